' Provides a settings window that loads several JSON-backed tables into editable tabs, lets the
' user change rows, and writes every table back to its file on save. Each table gets a tab built
' in code: a group combo box, action buttons and a DataGrid whose columns follow the table's
' fields. All of these are tracked in _ControlsByLibrary. Every row edit (add, paste, fill down,
' clear, duplicate, remove) first calls CommitVisibleGrids, then recomputes the alj field through
' AcceptRowChanges. Save validates and serializes all tables before writing any file. The window
' also stores a few view-model settings and a folder path that is passed to AssemblyResolver.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports Ookii.Dialogs.Wpf

Namespace BelneRex
Partial Public Class MirilioSettingsWindow
    Inherits Window

#Region "Fields"

    ''' <summary>
    ''' Tables shown in the tabs. When a MainViewModel becomes the data context, this is replaced by
    ''' that model's own collection, so LoadLibraries clears and refills the instance the view model
    ''' also holds.
    ''' </summary>
    Private _Libraries As New ObservableCollection(Of TglbLibrary)
    ''' <summary>
    ''' Pairs of display name and file path that LoadLibraries reads. Only pairs whose file exists
    ''' become tabs. The API-mode constructor replaces these entries with the paths of the tables
    ''' passed in.
    ''' </summary>
    Private ReadOnly _LibraryPaths As New List(Of KeyValuePair(Of String, String)) From {
        New KeyValuePair(Of String, String)(Resources2.ResourceStrings.akw(), Resources2.ResourceStrings.BU()),
        New KeyValuePair(Of String, String)(Resources2.ResourceStrings.akX(), Resources2.ResourceStrings.BV()),
        New KeyValuePair(Of String, String)(Resources2.ResourceStrings.aIm(), Resources2.ResourceStrings.SA())
    }
    ''' <summary>
    ''' Per-table grid and combo box. GetControls creates entries on first access, so any lookup
    ''' adds an entry. LoadLibraries clears the map along with the tabs.
    ''' </summary>
    Private ReadOnly _ControlsByLibrary As New Dictionary(Of TglbLibrary, LibraryControls)
    ''' <summary>
    ''' True while tabs are being built, so that selection-change and edit-ending handlers ignore
    ''' the events this raises.
    ''' </summary>
    Private _IsLoading As Boolean
    ''' <summary>
    ''' Set by SetRefreshState. While true, closing is cancelled and Reload and Save return without
    ''' acting.
    ''' </summary>
    Private _IsRefreshing As Boolean
    ''' <summary>
    ''' Guards GroupCombo_SelectionChanged against reacting to its own revert of the combo box
    ''' selection.
    ''' </summary>
    Private _IsRestoringGroup As Boolean

#End Region ' Fields

#Region "Constructor"

    ''' <summary>
    ''' The normal mode gets its tables later, from the data context. Nothing is loaded until
    ''' DataContextChanged delivers a MainViewModel.
    ''' </summary>
    Public Sub New()

        InitializeComponent()
        ' Normalizes the stored path setting and shows it before the window appears.
        UpdateSylezaRunPathDisplay()
        AddHandler DataContextChanged, AddressOf Window_DataContextChanged
        AddHandler Closing, AddressOf Window_Closing

    End Sub

    ''' <summary>
    ''' API mode constructor: shows the libraries that are passed in.
    ''' </summary>
    Friend Sub New(_Libraries As IEnumerable(Of TglbLibrary))

        ' Empty TextBox style so the theme style is not applied in API mode.
        Resources(Resources2.ResourceStrings.akx()) = New Style(GetType(TextBox))

        InitializeComponent()
        ' API mode subscribes only to Closing. It does not react to the data context and does not
        ' show the stored path.
        AddHandler Closing, AddressOf Window_Closing

        ' In API mode the paths come from the libraries that are passed in.
        _LibraryPaths.Clear()

        ' The constructor parameter shadows the _Libraries field, so the field is reached through
        ' Me. _IsLoading keeps the handlers of the new tabs quiet while they are added.
        _IsLoading = True
        For Each _Library In _Libraries
            Me._Libraries.Add(_Library)
            ' The file path is recorded so that a later Reload reads these same files through
            ' LoadLibraries.
            _LibraryPaths.Add(New KeyValuePair(Of String, String)(_Library.DisplayName, _Library.FilePath))
            LibrariesTabControl.Items.Add(CreateLibraryTab(_Library))
        Next
        _IsLoading = False

        If Me._Libraries.Count > 0 Then
            ' Index 2 is the first table tab, because LoadLibraries keeps the first two tab items
            ' fixed and adds tables after them.
            LibrariesTabControl.SelectedIndex = 2
        End If
        StatusText.Text = Resources2.ResourceStrings.akY()

    End Sub

    ''' <summary>Reacts to the MainViewModel being set as the data context.</summary>
    Private Sub Window_DataContextChanged(_Sender As Object, _Event As DependencyPropertyChangedEventArgs)

        ' Any other data context, including Nothing, leaves the current tables and tabs unchanged.
        Dim _NewViewModel As MainViewModel = TryCast(_Event.NewValue, MainViewModel)
        If _NewViewModel IsNot Nothing Then
            _Libraries = _NewViewModel.MirilioSettingsLibraries
            LoadLibraries()
        End If

    End Sub

    ''' <summary>
    ''' Keeps the window open while an external reload reported through SetRefreshState is still
    ''' running.
    ''' </summary>
    Private Sub Window_Closing(_Sender As Object, _Event As CancelEventArgs)

        If _IsRefreshing Then _Event.Cancel = True

    End Sub

#End Region ' Constructor

#Region "Save Event"

    ''' <summary>
    ''' Raised only after every file has been written and the main settings have been stored.
    ''' </summary>
    Public Event LibrariesSaved As EventHandler

    ''' <summary>
    ''' Set to True by a successful save. No code here sets it back to False, so it stays True for
    ''' the rest of the window's life.
    ''' </summary>
    Public Property HasSavedChanges As Boolean

#End Region ' Save Event


#Region "IFC Refresh Progress"

    ''' <summary>
    ''' Callers set this state while an IFC reload is running. The window then blocks all interaction
    ''' (via IsEnabled on the root Grid) and shows the status text.
    ''' </summary>
    Public Sub SetRefreshState(ByVal _IsBusy As Boolean, Optional ByVal _Message As String = Nothing)

        ' Passing Nothing as the message keeps the current status text. This lets callers toggle
        ' only the busy state.
        _IsRefreshing = _IsBusy
        SettingsRoot.IsEnabled = Not _IsBusy
        If _Message IsNot Nothing Then StatusText.Text = _Message

    End Sub

    ''' <summary>
    ''' Maps a field name to a column header. Lookup uses the name lowercased with the invariant
    ''' culture, so each case matches only its lowercase form. Unknown names are returned unchanged
    ''' as the header.
    ''' </summary>
    Private Function GetColumnHeader(ByVal _Name As String) As String

        Select Case _Name.ToLowerInvariant()
            Case Resources2.ResourceStrings.aky() : Return Resources2.ResourceStrings.aLC()
            Case Resources2.ResourceStrings.akZ() : Return Resources2.ResourceStrings.aLc()
            Case Resources2.ResourceStrings.akz() : Return Resources2.ResourceStrings.aLD()
            Case Resources2.ResourceStrings.aLA() : Return Resources2.ResourceStrings.aLd()
            Case Resources2.ResourceStrings.aLa() : Return Resources2.ResourceStrings.aLE()
            Case Resources2.ResourceStrings.aLB() : Return Resources2.ResourceStrings.aLe()
            Case Resources2.ResourceStrings.aLb() : Return Resources2.ResourceStrings.aLF()
            Case Else : Return _Name
        End Select

    End Function

#End Region ' IFC Refresh Progress

#Region "Events"

    ''' <summary>
    ''' Pending cell and row edits are cancelled, not committed, because LoadLibraries rebuilds
    ''' every tab from the files and discards unsaved changes.
    ''' </summary>
    Private Sub BtnReload_Click(_Sender As Object, _Event As RoutedEventArgs)

        If _IsRefreshing Then Exit Sub

        For Each _Library In _Libraries
            GetControls(_Library).DataGrid?.CancelEdit(DataGridEditingUnit.Cell)
            GetControls(_Library).DataGrid?.CancelEdit(DataGridEditingUnit.Row)
        Next
        LoadLibraries()

    End Sub

    ''' <summary>
    ''' Saves all loaded libraries to their files and stores the main settings.
    ''' </summary>
    Private Sub BtnSave_Click(_Sender As Object, _Event As RoutedEventArgs)

        ' Save runs in four stages: commit open edits, check member-family values, serialize and
        ' check every table, then write the files. Each stage finishes for all tables before the
        ' next one starts.
        Try
            If _IsRefreshing Then Exit Sub
            ' A failed commit leaves the grid in edit mode and sets the status text, and nothing
            ' is saved.
            If Not CommitVisibleGrids() Then Exit Sub

            For Each _Library In _Libraries
                ' Stops at the first table that fails the check. ValidateMemberFamilyAssignments
                ' has already shown its own message by then.
                If Not ValidateMemberFamilyAssignments(_Library) Then Exit Sub
            Next

            Dim _SerializedLibraries As New Dictionary(Of TglbLibrary, String)
            ' Validate before writing so one invalid library cannot leave another library saved already.
            For Each _Library In _Libraries
                ' Any exception from Serialize or ValidateBoltParameters reaches the Catch before
                ' the first file is written, so no file is changed in that case.
                Dim _Json As String = MirilioLibraryEditor.Serialize(_Library)
                MirilioLibraryEditor.ValidateBoltParameters(_Library, _Json)
                _SerializedLibraries.Add(_Library, _Json)
            Next

            For Each _LibraryToSave In _SerializedLibraries
                ' Files are written as UTF-8 without a byte order mark, in the order the tables
                ' appear in _Libraries.
                File.WriteAllText(_LibraryToSave.Key.FilePath, _LibraryToSave.Value, New UTF8Encoding(False))
            Next

            ' In API mode there is no MainViewModel as data context, so only the table files are
            ' saved.
            Dim _ViewModel As MainViewModel = TryCast(DataContext, MainViewModel)
            If _ViewModel IsNot Nothing Then
                ' Persist main settings
                My.Settings.ShowBackmarkLinesByDefault = _ViewModel.ShowBackmarkLinesByDefault
                My.Settings.MirilioIncrementalCalculationMode = _ViewModel.MirilioIncrementalCalculationMode.ToString()
                My.Settings.MirilioDiagnosticsEnabled = _ViewModel.MirilioDiagnosticsEnabled
                My.Settings.AddOnlySpliceConnectionsInSyleza = _ViewModel.AddOnlySpliceConnectionsInSyleza
                My.Settings.Save()
            End If

            ' The flag, status text and event are reached only when every write and the settings
            ' save succeeded. Otherwise control goes to the Catch.
            HasSavedChanges = True
            StatusText.Text = Resources2.ResourceStrings.Sd()
            RaiseEvent LibrariesSaved(Me, EventArgs.Empty)
        Catch _Exception As Exception
            MessageBox.Show(_Exception.Message, Resources2.ResourceStrings.Bl(), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Lets the user pick a folder and accepts it only if TryResolveSylezaRunPath finds a valid run
    ''' folder in it or in its OF subfolder.
    ''' </summary>
    Private Sub BtnResetSylezaRunPath_Click(_Sender As Object, _Event As RoutedEventArgs)

        Dim _BrowseDialog As New VistaFolderBrowserDialog With {
            .Description = Resources2.ResourceStrings.aLf(),
            .UseDescriptionForTitle = True,
            .ShowNewFolderButton = False,
            .SelectedPath = GetSylezaRunPathDialogStartPath()
        }

        ' ShowDialog returns a nullable Boolean, so both Nothing and False count as cancel.
        If _BrowseDialog.ShowDialog() <> True Then Exit Sub

        Dim _ResolvedSylezaRunPath As String = Resources2.ResourceStrings.c()
        If Not TryResolveSylezaRunPath(_BrowseDialog.SelectedPath, _ResolvedSylezaRunPath) Then
            MessageBox.Show(Resources2.ResourceStrings.aLG(), Resources2.ResourceStrings.df(), MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If

        Try
            ' The setting is saved before AssemblyResolver.Hook runs. If Save throws, the resolver
            ' is not hooked and the shown path is not refreshed.
            My.Settings.SylezaRunPath = _ResolvedSylezaRunPath
            My.Settings.Save()
            AssemblyResolver.Hook(_ResolvedSylezaRunPath)
            UpdateSylezaRunPathDisplay()
            StatusText.Text = Resources2.ResourceStrings.aLg()
        Catch ex As Exception
            MessageBox.Show(ex.Message, Resources2.ResourceStrings.df(), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    Private Sub BtnDependencyGraph_Click(_Sender As Object, _Event As RoutedEventArgs)

        Dim _ViewModel As MainViewModel = TryCast(DataContext, MainViewModel)
        If _ViewModel Is Nothing Then Exit Sub
        ' The graph window opens only in Compare or Incremental mode. For any other mode the click
        ' does nothing.
        If _ViewModel.MirilioIncrementalCalculationMode <> IFCIncrementalCalculationMode.Compare AndAlso _ViewModel.MirilioIncrementalCalculationMode <> IFCIncrementalCalculationMode.Incremental Then Exit Sub

        Dim _DependencyWindow As New IFCDependencyGraphWindow With {
            .DataContext = _ViewModel,
            .Owner = Me
        }
        _DependencyWindow.ShowDialog()

    End Sub

    Private Sub BtnSylezaMemberFamilyInfo_Click(_Sender As Object, _Event As RoutedEventArgs)

        Dim _Dialog As Window = CreateSylezaMemberFamilyDialog()
        _Dialog.Owner = Me
        _Dialog.ShowDialog()

    End Sub

    ''' <summary>
    ''' Builds a modal info dialog in code. It shows the profile-rule content when the assignment
    ''' type equals the ld resource, and the beam-length content otherwise.
    ''' </summary>
    Private Function CreateSylezaMemberFamilyDialog() As Window

        Dim _Dialog As New Window With {
            .Title = Resources2.ResourceStrings.aLH(),
            .WindowStartupLocation = WindowStartupLocation.CenterOwner,
            .ResizeMode = ResizeMode.NoResize,
            .SizeToContent = SizeToContent.WidthAndHeight,
            .ShowInTaskbar = False,
            .WindowStyle = WindowStyle.ToolWindow,
            .Background = New SolidColorBrush(Color.FromRgb(&HF5, &HF7, &HFA))
        }

        Dim _Panel As New StackPanel With {.Width = 680}
        Dim _Border As New Border With {
            .Background = Brushes.White,
            .BorderBrush = New SolidColorBrush(Color.FromRgb(&HD8, &HDE, &HE8)),
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(8),
            .Padding = New Thickness(18),
            .Child = _Panel
        }
        Dim _Model As MainViewModel = TryCast(DataContext, MainViewModel)
        Dim _MemberFamilyAssignmentType As String
        If _Model Is Nothing Then
            ' Without a MainViewModel, for example in API mode, the aEV resource value is used as
            ' the assignment type. That value then decides which content is shown.
            _MemberFamilyAssignmentType = Resources2.ResourceStrings.aEV()
        Else
            _MemberFamilyAssignmentType = _Model.MemberFamilyAssignmentType
        End If

        _Panel.Children.Add(New TextBlock With {
            .Text = String.Format(Resources2.ResourceStrings.aLh(), _MemberFamilyAssignmentType),
            .FontSize = 18,
            .FontWeight = FontWeights.SemiBold,
            .Foreground = New SolidColorBrush(Color.FromRgb(&H20, &H2A, &H36))
        })

        If _MemberFamilyAssignmentType = Resources2.ResourceStrings.ld() Then
            AddProfileRuleContent(_Panel)
        Else
            AddBeamLengthRuleContent(_Panel)
        End If

        ' IsCancel and IsDefault are both set, so Esc and Enter close the dialog, as does a click.
        Dim _CloseButton As New Button With {
            .Content = Resources2.ResourceStrings.cF(),
            .Width = 86,
            .Height = 30,
            .HorizontalAlignment = HorizontalAlignment.Right,
            .Margin = New Thickness(0, 16, 0, 0),
            .IsCancel = True,
            .IsDefault = True
        }
        ' The lambda captures _Dialog, so the button closes exactly the window it was built for.
        AddHandler _CloseButton.Click, Sub(_Sender As Object, _Event As RoutedEventArgs) _Dialog.Close()
        _Panel.Children.Add(_CloseButton)

        _Dialog.Content = _Border
        Return _Dialog

    End Function

    ''' <summary>
    ''' Adds the beam-length rule text: an intro line, two rows of two equal-width info columns, and
    ''' a small note at the bottom.
    ''' </summary>
    Private Sub AddBeamLengthRuleContent(_Panel As StackPanel)

        _Panel.Children.Add(New TextBlock With {
            .Text = Resources2.ResourceStrings.aLI(),
            .Margin = New Thickness(0, 6, 0, 0),
            .Foreground = New SolidColorBrush(Color.FromRgb(&H4B, &H55, &H63)),
            .TextWrapping = TextWrapping.Wrap
        })

        Dim _BeamGrid As New Grid With {.Margin = New Thickness(0, 14, 0, 0)}
        _BeamGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        _BeamGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        Dim _BeamTypeColumnContent As Border = CreateInfoColumn(Resources2.ResourceStrings.aLi(), {Resources2.ResourceStrings.aLJ(), Resources2.ResourceStrings.aLj(), Resources2.ResourceStrings.aLK(), Resources2.ResourceStrings.aLk()})
        Dim _SectionColumnContent As Border = CreateInfoColumn(Resources2.ResourceStrings.aLL(), {Resources2.ResourceStrings.aLl(), Resources2.ResourceStrings.aLM()})
        Grid.SetColumn(_BeamTypeColumnContent, 0)
        Grid.SetColumn(_SectionColumnContent, 1)
        ' Only the right-hand column gets a left margin, which puts an 8-unit gap between the two
        ' columns.
        _SectionColumnContent.Margin = New Thickness(8, 0, 0, 0)
        _BeamGrid.Children.Add(_BeamTypeColumnContent)
        _BeamGrid.Children.Add(_SectionColumnContent)
        _Panel.Children.Add(_BeamGrid)

        Dim _KneeBraceGrid As New Grid With {.Margin = New Thickness(0, 8, 0, 0)}
        _KneeBraceGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        _KneeBraceGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        Dim _KneeBraceTypeColumnContent As Border = CreateInfoColumn(Resources2.ResourceStrings.aLm(), {Resources2.ResourceStrings.aLN(), Resources2.ResourceStrings.aLn()})
        Dim _KneeBraceSortingColumnContent As Border = CreateInfoColumn(Resources2.ResourceStrings.aLO(), {Resources2.ResourceStrings.aLo(), Resources2.ResourceStrings.aLP(), Resources2.ResourceStrings.aLp()})
        Grid.SetColumn(_KneeBraceTypeColumnContent, 0)
        Grid.SetColumn(_KneeBraceSortingColumnContent, 1)
        _KneeBraceSortingColumnContent.Margin = New Thickness(8, 0, 0, 0)
        _KneeBraceGrid.Children.Add(_KneeBraceTypeColumnContent)
        _KneeBraceGrid.Children.Add(_KneeBraceSortingColumnContent)
        _Panel.Children.Add(_KneeBraceGrid)

        _Panel.Children.Add(New TextBlock With {
            .Text = Resources2.ResourceStrings.aLQ(),
            .Margin = New Thickness(0, 12, 0, 0),
            .Foreground = New SolidColorBrush(Color.FromRgb(&H6B, &H72, &H80)),
            .FontSize = 12,
            .TextWrapping = TextWrapping.Wrap
        })

    End Sub

    ''' <summary>
    ''' Adds the profile rule text: an intro, a highlighted line, three equal-width info columns and
    ''' a small note.
    ''' </summary>
    Private Sub AddProfileRuleContent(_Panel As StackPanel)

        _Panel.Children.Add(New TextBlock With {
            .Text = Resources2.ResourceStrings.aLq(),
            .Margin = New Thickness(0, 6, 0, 0),
            .Foreground = New SolidColorBrush(Color.FromRgb(&H4B, &H55, &H63)),
            .TextWrapping = TextWrapping.Wrap
        })
        _Panel.Children.Add(New TextBlock With {
            .Text = Resources2.ResourceStrings.aLR(),
            .Margin = New Thickness(0, 10, 0, 0),
            .FontWeight = FontWeights.SemiBold,
            .Foreground = New SolidColorBrush(Color.FromRgb(&H25, &H63, &HEB))
        })

        Dim _Grid As New Grid With {.Margin = New Thickness(0, 14, 0, 0)}
        For _Index As Integer = 0 To 2
            _Grid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        Next

        Dim _BeamTypeColumnContent As Border = CreateInfoColumn(Resources2.ResourceStrings.aLr(), {Resources2.ResourceStrings.aLS(), Resources2.ResourceStrings.aLs(), Resources2.ResourceStrings.aLT()})
        Dim _SectionColumnContent As Border = CreateInfoColumn(Resources2.ResourceStrings.aLt(), {Resources2.ResourceStrings.aLU(), Resources2.ResourceStrings.aLu(), Resources2.ResourceStrings.aLV()})
        Dim _KneeBraceColumnContent As Border = CreateInfoColumn(Resources2.ResourceStrings.aLv(),
                                                            {Resources2.ResourceStrings.aLW(), Resources2.ResourceStrings.aLw(), Resources2.ResourceStrings.aLX(),
                                                             Resources2.ResourceStrings.aLx(), Resources2.ResourceStrings.aLY(), Resources2.ResourceStrings.aLy()})
        Grid.SetColumn(_BeamTypeColumnContent, 0)
        Grid.SetColumn(_SectionColumnContent, 1)
        Grid.SetColumn(_KneeBraceColumnContent, 2)
        ' Margins on both sides of the middle column put 8-unit gaps between all three columns.
        _SectionColumnContent.Margin = New Thickness(8, 0, 8, 0)
        _Grid.Children.Add(_BeamTypeColumnContent)
        _Grid.Children.Add(_SectionColumnContent)
        _Grid.Children.Add(_KneeBraceColumnContent)
        _Panel.Children.Add(_Grid)

        _Panel.Children.Add(New TextBlock With {
            .Text = Resources2.ResourceStrings.aLZ(),
            .Margin = New Thickness(0, 12, 0, 0),
            .Foreground = New SolidColorBrush(Color.FromRgb(&H6B, &H72, &H80)),
            .FontSize = 12,
            .TextWrapping = TextWrapping.Wrap
        })

    End Sub

    ''' <summary>
    ''' Builds one rounded, bordered box with a bold title followed by one wrapped text line per
    ''' entry. An empty sequence yields a box that holds only the title.
    ''' </summary>
    Private Function CreateInfoColumn(_Title As String, _Lines As IEnumerable(Of String)) As Border

        Dim _Content As New StackPanel
        _Content.Children.Add(New TextBlock With {
            .Text = _Title,
            .FontWeight = FontWeights.SemiBold,
            .Foreground = New SolidColorBrush(Color.FromRgb(&H20, &H2A, &H36)),
            .Margin = New Thickness(0, 0, 0, 8)
        })
        For Each _Line In _Lines
            _Content.Children.Add(New TextBlock With {
                .Text = _Line,
                .Foreground = New SolidColorBrush(Color.FromRgb(&H4B, &H55, &H63)),
                .FontSize = 12,
                .Margin = New Thickness(0, 0, 0, 5),
                .TextWrapping = TextWrapping.Wrap
            })
        Next

        Return New Border With {
            .Background = New SolidColorBrush(Color.FromRgb(&HF8, &HFA, &HFC)),
            .BorderBrush = New SolidColorBrush(Color.FromRgb(&HE5, &HEA, &HF1)),
            .BorderThickness = New Thickness(1),
            .CornerRadius = New CornerRadius(6),
            .Padding = New Thickness(10),
            .Child = _Content
        }

    End Function

    ''' <summary>
    ''' Normalizes the stored run path and writes it back to the setting when it changed, without
    ''' calling Save. The shown text uses the alA resource when the path is blank.
    ''' </summary>
    Private Sub UpdateSylezaRunPathDisplay()

        Dim _StoredSylezaRunPath As String = AssemblyResolver.NormalizeSylezaRunPath(My.Settings.SylezaRunPath)
        If _StoredSylezaRunPath <> My.Settings.SylezaRunPath Then My.Settings.SylezaRunPath = _StoredSylezaRunPath
        SylezaRunPathText.Text = String.Format(Resources2.ResourceStrings.aLz(), If(String.IsNullOrWhiteSpace(_StoredSylezaRunPath), Resources2.ResourceStrings.alA(), _StoredSylezaRunPath))

    End Sub

    ''' <summary>
    ''' Start folder for the browse dialog, in this order: the normalized stored path if the
    ''' directory exists, then the ala resource folder if it exists, then the c resource value.
    ''' </summary>
    Private Function GetSylezaRunPathDialogStartPath() As String

        Dim _StoredSylezaRunPath As String = AssemblyResolver.NormalizeSylezaRunPath(My.Settings.SylezaRunPath)
        If _StoredSylezaRunPath <> My.Settings.SylezaRunPath Then My.Settings.SylezaRunPath = _StoredSylezaRunPath
        If Directory.Exists(_StoredSylezaRunPath) Then Return _StoredSylezaRunPath
        If Directory.Exists(Resources2.ResourceStrings.ala()) Then Return Resources2.ResourceStrings.ala()
        Return Resources2.ResourceStrings.c()

    End Function

    ''' <summary>
    ''' Trailing separators are trimmed before testing. A selection such as a folder path ending in
    ''' a backslash is tested without it, and then with the OF subfolder appended. The first
    ''' candidate that passes is returned through _ResolvedPath. When it returns False,
    ''' _ResolvedPath holds the c resource value.
    ''' </summary>
    Private Function TryResolveSylezaRunPath(_SelectedPath As String, ByRef _ResolvedPath As String) As Boolean

        _ResolvedPath = Resources2.ResourceStrings.c()
        If String.IsNullOrWhiteSpace(_SelectedPath) Then Return False

        Dim _NormalizedPath As String = _SelectedPath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
        If LooksLikeSylezaRunFolder(_NormalizedPath) Then
            _ResolvedPath = _NormalizedPath
            Return True
        End If
        Dim _SylezaSubFolder As String = Path.Combine(_NormalizedPath, Resources2.ResourceStrings.OF())
        If LooksLikeSylezaRunFolder(_SylezaSubFolder) Then
            _ResolvedPath = _SylezaSubFolder
            Return True
        End If

        Return False

    End Function

    Private Function LooksLikeSylezaRunFolder(_Path As String) As Boolean
        Return AssemblyResolver.IsSylezaRunFolder(_Path)
    End Function

    ''' <summary>
    ''' Rebuilds every table tab from the files in _LibraryPaths. The first two tab items are kept,
    ''' and everything from index 2 on is removed and re-created.
    ''' </summary>
    Private Sub LoadLibraries()

        Try
            _IsLoading = True
            ' Clearing the map together with the collection keeps stale grids from matching old
            ' table objects.
            _Libraries.Clear()
            _ControlsByLibrary.Clear()

            While LibrariesTabControl.Items.Count > 2
                LibrariesTabControl.Items.RemoveAt(2)
            End While

            For Each _LibraryPath In _LibraryPaths
                ' A missing file is skipped without a message. Only read or parse errors reach the
                ' Catch, and tables loaded before the error stay in place.
                If File.Exists(_LibraryPath.Value) Then
                    Dim _Library As TglbLibrary = MirilioLibraryEditor.LoadFromJson(_LibraryPath.Key,
                                                                                   _LibraryPath.Value,
                                                                                   File.ReadAllText(_LibraryPath.Value))
                    _Libraries.Add(_Library)
                    LibrariesTabControl.Items.Add(CreateLibraryTab(_Library))
                End If
            Next
            ' Selects the first fixed tab after a reload, unlike the API-mode constructor, which
            ' selects the first table tab.
            LibrariesTabControl.SelectedIndex = 0
            StatusText.Text = If(_Libraries.Count = 0, Resources2.ResourceStrings.alB(), Resources2.ResourceStrings.akY())
        Catch _Exception As Exception
            MessageBox.Show(_Exception.Message, Resources2.ResourceStrings.Bl(), MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            ' Reset in Finally so a failed load does not leave the edit handlers muted.
            _IsLoading = False
        End Try

    End Sub

    ''' <summary>
    ''' The table is stored in the Tag of the tab, the combo box and every button. The click
    ''' handlers read it back from the sender's Tag to know which table to act on.
    ''' </summary>
    Private Function CreateLibraryTab(_Library As TglbLibrary) As TabItem

        Dim _CurrentDataGrid As DataGrid
        Dim _Tab As New TabItem() With {
            .Header = _Library.DisplayName,
            .Tag = _Library
        }

        Dim _TabContent As New Grid With {.Margin = New Thickness(0)}
        _TabContent.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        _TabContent.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})

        Dim _ToolbarGrid As New Grid With {.Margin = New Thickness(0, 12, 0, 10)}
        _ToolbarGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
        _ToolbarGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})
        _ToolbarGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})
        _ToolbarGrid.ColumnDefinitions.Add(New ColumnDefinition With {.Width = GridLength.Auto})

        Dim _GroupLabel As New TextBlock With {
            .Text = Resources2.ResourceStrings.alb(),
            .VerticalAlignment = VerticalAlignment.Center,
            .Foreground = Brushes.DimGray
        }
        Grid.SetColumn(_GroupLabel, 0)
        _ToolbarGrid.Children.Add(_GroupLabel)

        ' The combo box shows the table's groups and starts on the selected group. A change
        ' reaches GroupCombo_SelectionChanged, which swaps the grid's ItemsSource.
        Dim _GroupCombo As New ComboBox With {
            .ItemsSource = _Library.Groups,
            .DisplayMemberPath = Resources2.ResourceStrings.cB(),
            .SelectedItem = _Library.SelectedGroup,
            .Tag = _Library,
            .Style = TryCast(FindResource(Resources2.ResourceStrings.alC()), Style)
        }
        AddHandler _GroupCombo.SelectionChanged, AddressOf GroupCombo_SelectionChanged
        Grid.SetColumn(_GroupCombo, 1)
        _ToolbarGrid.Children.Add(_GroupCombo)

        Dim _ActionPanel As New WrapPanel With {.HorizontalAlignment = HorizontalAlignment.Right}
        Grid.SetColumn(_ActionPanel, 3)
        _ToolbarGrid.Children.Add(_ActionPanel)

        Dim _AddButton As New Button With {.Content = Resources2.ResourceStrings.alc(), .Tag = _Library, .Style = TryCast(FindResource(Resources2.ResourceStrings.alD()), Style)}
        AddHandler _AddButton.Click, AddressOf AddRowButton_Click
        _ActionPanel.Children.Add(_AddButton)

        Dim _DuplicateButton As New Button With {.Content = Resources2.ResourceStrings.ald(), .Tag = _Library, .Style = TryCast(FindResource(Resources2.ResourceStrings.alD()), Style)}
        AddHandler _DuplicateButton.Click, AddressOf DuplicateButton_Click
        _ActionPanel.Children.Add(_DuplicateButton)

        Dim _PasteButton As New Button With {.Content = Resources2.ResourceStrings.alE(), .Tag = _Library, .Style = TryCast(FindResource(Resources2.ResourceStrings.alD()), Style)}
        AddHandler _PasteButton.Click, AddressOf PasteButton_Click
        _ActionPanel.Children.Add(_PasteButton)

        Dim _FillDownButton As New Button With {.Content = Resources2.ResourceStrings.ale(), .Tag = _Library, .Style = TryCast(FindResource(Resources2.ResourceStrings.alD()), Style)}
        AddHandler _FillDownButton.Click, AddressOf FillDownButton_Click
        _ActionPanel.Children.Add(_FillDownButton)

        Dim _ClearCellButton As New Button With {.Content = Resources2.ResourceStrings.alF(), .Tag = _Library, .Style = TryCast(FindResource(Resources2.ResourceStrings.alD()), Style)}
        AddHandler _ClearCellButton.Click, AddressOf ClearCellButton_Click
        _ActionPanel.Children.Add(_ClearCellButton)

        Dim _RemoveButton As New Button With {.Content = Resources2.ResourceStrings.alf(), .Tag = _Library, .Style = TryCast(FindResource(Resources2.ResourceStrings.alD()), Style)}
        AddHandler _RemoveButton.Click, AddressOf RemoveButton_Click
        _ActionPanel.Children.Add(_RemoveButton)

        ' With no selected group, the grid starts with no items source.
        _CurrentDataGrid = New DataGrid With {
            .Style = TryCast(FindResource(Resources2.ResourceStrings.alG()), Style),
            .ItemsSource = If(_Library.SelectedGroup IsNot Nothing, _Library.SelectedGroup.Items, Nothing)
        }
        AddHandler _CurrentDataGrid.CellEditEnding, AddressOf DataGrid_CellEditEnding
        AddHandler _CurrentDataGrid.LoadingRow, AddressOf DataGrid_LoadingRow
        ' Row numbers from LoadingRow go stale after an insert or removal. The refresh is deferred
        ' to Loaded priority so row containers exist when the headers are renumbered.
        AddHandler _CurrentDataGrid.ItemContainerGenerator.ItemsChanged,
            Sub(_Sender As Object, _Event As System.Windows.Controls.Primitives.ItemsChangedEventArgs)
                _CurrentDataGrid.Dispatcher.BeginInvoke(New Action(Sub() RefreshRowHeaders(_CurrentDataGrid)), DispatcherPriority.Loaded)
            End Sub
        AddHandler _CurrentDataGrid.PreviewKeyDown, AddressOf DataGrid_PreviewKeyDown
        AddHandler _CurrentDataGrid.RowEditEnding, AddressOf DataGrid_RowEditEnding

        ' The grid must be registered before RefreshColumns is called, because RefreshColumns
        ' exits when the table has no grid.
        GetControls(_Library).DataGrid = _CurrentDataGrid
        GetControls(_Library).GroupCombo = _GroupCombo

        RefreshColumns(_Library)

        Grid.SetRow(_ToolbarGrid, 0)
        Grid.SetRow(_CurrentDataGrid, 1)
        _TabContent.Children.Add(_ToolbarGrid)
        _TabContent.Children.Add(_CurrentDataGrid)
        _Tab.Content = _TabContent

        Return _Tab

    End Function

    ''' <summary>
    ''' Rebuilds one text column per field, in the order of Fields. Other methods rely on this
    ''' order, because they use a column's index as the index into Fields.
    ''' </summary>
    Private Sub RefreshColumns(_Library As TglbLibrary)

        If GetControls(_Library)?.DataGrid Is Nothing Then Exit Sub
        GetControls(_Library).DataGrid.Columns.Clear()
        Dim _CellStyle As Style = TryCast(FindResource(Resources2.ResourceStrings.alg()), Style)
        Dim _EditStyle As Style = TryCast(FindResource(Resources2.ResourceStrings.alH()), Style)

        For Each _Field In _Library.Fields
            ' Fields for which IsKeyField is true are read-only in the grid. Their values come
            ' only from AcceptRowChanges.
            Dim _Column As New DataGridTextColumn With {
                .Header = GetColumnHeader(_Field),
                .ElementStyle = _CellStyle,
                .EditingElementStyle = _EditStyle,
                .IsReadOnly = MirilioLibraryEditor.IsKeyField(_Field),
                .Binding = New Binding(String.Format(Resources2.ResourceStrings.alh(), _Field)) With {.Mode = BindingMode.TwoWay, .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged}
            }

            ' The alI field takes the remaining width with at least 260 units. All other columns
            ' size to content with at least 86 units.
            If String.Equals(_Field, Resources2.ResourceStrings.alI(), StringComparison.OrdinalIgnoreCase) Then
                _Column.Width = New DataGridLength(1, DataGridLengthUnitType.Star)
                _Column.MinWidth = 260
            Else
                _Column.Width = New DataGridLength(1, DataGridLengthUnitType.Auto)
                _Column.MinWidth = 86
            End If
            GetControls(_Library).DataGrid.Columns.Add(_Column)
        Next

    End Sub

    Private Sub GroupCombo_SelectionChanged(_Sender As Object, _Event As SelectionChangedEventArgs)

        ' Ignores changes raised while tabs are built and changes caused by the revert below.
        If _IsLoading OrElse _IsRestoringGroup Then Exit Sub
        Dim _GroupCombo As ComboBox = TryCast(_Sender, ComboBox)
        Dim _Library As TglbLibrary = TryCast(_GroupCombo?.Tag, TglbLibrary)
        ' If the combo box carries no table, the table of the selected tab is used instead.
        If _Library Is Nothing Then
            Dim _SelectedTab As TabItem = TryCast(LibrariesTabControl.SelectedItem, TabItem)
            _Library = TryCast(_SelectedTab?.Tag, TglbLibrary)
        End If
        If _Library Is Nothing Then Exit Sub
        ' If the open edits cannot be committed, the combo box goes back to the table's current
        ' group, so the view and SelectedGroup stay in step.
        If Not CommitVisibleGrids() Then
            _IsRestoringGroup = True
            _GroupCombo.SelectedItem = _Library.SelectedGroup
            _IsRestoringGroup = False
            Exit Sub
        End If
        ' A selection that is not a TglbGroup sets SelectedGroup to Nothing, and the grid then
        ' shows no items.
        _Library.SelectedGroup = TryCast(_GroupCombo.SelectedItem, TglbGroup)
        If GetControls(_Library).DataGrid IsNot Nothing Then
            GetControls(_Library).DataGrid.ItemsSource = If(_Library.SelectedGroup IsNot Nothing, _Library.SelectedGroup.Items, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' A new row has every field set to the c resource value. Its alj value is computed by the next
    ''' CommitVisibleGrids, which Save always runs first.
    ''' </summary>
    Private Function CreateNewRow(_Library As TglbLibrary) As TglbRow

        If _Library Is Nothing Then Return New TglbRow(Nothing)
        Dim _Row As TglbRow = MirilioLibraryEditor.CreateRow(_Library, _Library.SelectedGroup)
        For Each _Field In _Library.Fields
            _Row(_Field) = Resources2.ResourceStrings.c()
        Next
        Return _Row

    End Function

    Private Sub AddRowButton_Click(_Sender As Object, _Event As RoutedEventArgs)

        Dim _Library As TglbLibrary = TryCast(TryCast(_Sender, Button)?.Tag, TglbLibrary)
        If _Library Is Nothing OrElse _Library.SelectedGroup Is Nothing Then Exit Sub
        If Not CommitVisibleGrids() Then Exit Sub

        ' The new row is appended at the end of the selected group.
        _Library.SelectedGroup.Items.Add(CreateNewRow(_Library))
        StatusText.Text = Resources2.ResourceStrings.ali()

    End Sub

    Private Sub DuplicateButton_Click(_Sender As Object, _Event As RoutedEventArgs)

        Dim _Library As TglbLibrary = TryCast(TryCast(_Sender, Button)?.Tag, TglbLibrary)
        DuplicateSelected(_Library)

    End Sub

    Private Sub PasteButton_Click(_Sender As Object, _Event As RoutedEventArgs)

        Dim _Library As TglbLibrary = TryCast(TryCast(_Sender, Button)?.Tag, TglbLibrary)
        PasteFromClipboard(_Library)

    End Sub

    Private Sub FillDownButton_Click(_Sender As Object, _Event As RoutedEventArgs)

        Dim _Library As TglbLibrary = TryCast(TryCast(_Sender, Button)?.Tag, TglbLibrary)
        FillDownSelectedCells(_Library)

    End Sub

    Private Sub ClearCellButton_Click(_Sender As Object, _Event As RoutedEventArgs)

        Dim _Library As TglbLibrary = TryCast(TryCast(_Sender, Button)?.Tag, TglbLibrary)
        ClearSelectedCells(_Library)

    End Sub

    Private Sub RemoveButton_Click(_Sender As Object, _Event As RoutedEventArgs)

        Dim _Library As TglbLibrary = TryCast(TryCast(_Sender, Button)?.Tag, TglbLibrary)
        If _Library?.SelectedGroup Is Nothing OrElse GetControls(_Library).DataGrid Is Nothing Then Exit Sub
        If Not CommitVisibleGrids() Then Exit Sub

        ' All rows touched by a selected cell or selected item are removed, and the status changes
        ' only if at least one row was found.
        Dim _Rows As List(Of TglbRow) = GetSelectedRows(_Library)
        For Each _Row In _Rows
            _Library.SelectedGroup.Items.Remove(_Row)
        Next
        If _Rows.Any() Then StatusText.Text = Resources2.ResourceStrings.ali()

    End Sub

    ''' <summary>Shows the row number in the header of each loaded row.</summary>
    Private Sub DataGrid_LoadingRow(_Sender As Object, _Event As DataGridRowEventArgs)
        ' The header shows the row position counting from 1. Rows re-created later by
        ' virtualization get their number again here.
        _Event.Row.Header = (_Event.Row.GetIndex() + 1).ToString(CultureInfo.InvariantCulture)
    End Sub

    ''' <summary>Rebuilds the display of the row numbers after inserting into, deleting from or sorting the collection.</summary>
    Private Sub RefreshRowHeaders(_DataGrid As DataGrid)
        ' Rows without a realized container are skipped. LoadingRow numbers them once they are
        ' created.
        For _Index As Integer = 0 To _DataGrid.Items.Count - 1
            Dim _Row As DataGridRow = TryCast(_DataGrid.ItemContainerGenerator.ContainerFromIndex(_Index), DataGridRow)
            If _Row IsNot Nothing Then _Row.Header = (_Index + 1).ToString(CultureInfo.InvariantCulture)
        Next
    End Sub

    Private Sub DataGrid_PreviewKeyDown(_Sender As Object, _Event As KeyEventArgs)

        Dim _DataGrid As DataGrid = TryCast(_Sender, DataGrid)
        ' Finds the table whose grid raised the event by comparing grid references.
        Dim _Library As TglbLibrary = _Libraries.FirstOrDefault(Function(_ActiveLibrary) GetControls(_ActiveLibrary).DataGrid Is _DataGrid)
        ' Keys typed into an open cell editor go to the TextBox, so paste, fill down and delete
        ' act on whole cells only when no cell is being edited.
        If _Library Is Nothing OrElse TypeOf _Event.OriginalSource Is TextBox Then Exit Sub

        ' Modifiers must equal Control exactly, so for example Ctrl+Shift+V is not handled here.
        If Keyboard.Modifiers = ModifierKeys.Control AndAlso _Event.Key = Key.V Then
            PasteFromClipboard(_Library)
            _Event.Handled = True
        ElseIf Keyboard.Modifiers = ModifierKeys.Control AndAlso _Event.Key = Key.D Then
            FillDownSelectedCells(_Library)
            _Event.Handled = True
        ElseIf _Event.Key = Key.Delete Then
            ClearSelectedCells(_Library)
            _Event.Handled = True
        End If

    End Sub

    Private Sub DataGrid_CellEditEnding(_Sender As Object, _Event As DataGridCellEditEndingEventArgs)

        ' Only committed edits outside loading mark the status as changed.
        If _IsLoading OrElse _Event.EditAction <> DataGridEditAction.Commit Then Exit Sub
        StatusText.Text = Resources2.ResourceStrings.ali()

    End Sub

    Private Sub PasteFromClipboard(_Library As TglbLibrary)
        If _Library?.SelectedGroup Is Nothing OrElse GetControls(_Library).DataGrid Is Nothing Then Exit Sub
        If Not Clipboard.ContainsText() Then Exit Sub
        PasteText(_Library, Clipboard.GetText())
    End Sub

    ''' <summary>
    ''' Pasting starts at the current cell. Each text line fills one row and each tab-separated
    ''' value fills one field to the right. Rows are added when the text runs past the end of the
    ''' group.
    ''' </summary>
    Private Sub PasteText(_Library As TglbLibrary, _ClipboardText As String)

        If _Library?.SelectedGroup Is Nothing OrElse GetControls(_Library).DataGrid Is Nothing OrElse _ClipboardText Is Nothing Then Exit Sub
        If Not CommitVisibleGrids() Then Exit Sub

        ' Replaces the aV and CD resource strings with the TY resource string and then splits on
        ' TY, so line breaks of either form end a row.
        Dim _Lines As List(Of String) = _ClipboardText.Replace(Resources2.ResourceStrings.aV(), Resources2.ResourceStrings.TY()).Replace(Resources2.ResourceStrings.CD(), Resources2.ResourceStrings.TY()).Split(New String() {Resources2.ResourceStrings.TY()}, StringSplitOptions.None).ToList()
        ' A final element equal to the c resource value is dropped, so it does not add an extra
        ' row.
        If _Lines.Count > 0 AndAlso _Lines(_Lines.Count - 1) = Resources2.ResourceStrings.c() Then _Lines.RemoveAt(_Lines.Count - 1)
        If _Lines.Count = 0 Then Exit Sub

        ' For example, a start at row 5, field 1 with three lines fills rows 5, 6 and 7. If the
        ' group holds 6 rows, rows 6 and 7 are appended first.
        Dim _RowStartIndex As Integer = FindPasteRowIndex(_Library)
        Dim _FieldStartIndex As Integer = FindPasteFieldIndex(_Library)
        Dim _ChangedRows As Integer = 0

        For _LineIndex As Integer = 0 To _Lines.Count - 1
            Dim _RowIndex As Integer = _RowStartIndex + _LineIndex
            ' Missing rows are appended before their values are filled in.
            While _RowIndex >= _Library.SelectedGroup.Items.Count
                _Library.SelectedGroup.Items.Add(CreateNewRow(_Library))
            End While

            Dim _Values As String() = _Lines(_LineIndex).Split(New Char() {ControlChars.Tab}, StringSplitOptions.None)
            Dim _Row As TglbRow = _Library.SelectedGroup.Items(_RowIndex)
            For _ValueIndex As Integer = 0 To _Values.Length - 1
                Dim _TargetFieldIndex As Integer = _FieldStartIndex + _ValueIndex
                ' Values beyond the last field are dropped.
                If _TargetFieldIndex >= _Library.Fields.Count Then Exit For
                ' A value aimed at a key field is skipped, but it still takes up that column
                ' position, so later values keep their alignment.
                If MirilioLibraryEditor.IsKeyField(_Library.Fields(_TargetFieldIndex)) Then Continue For
                _Row(_Library.Fields(_TargetFieldIndex)) = _Values(_ValueIndex)
            Next
            AcceptRowChanges(_Library, _Library.SelectedGroup, _Row)
            ' Counts pasted lines, and each one counts as a changed row even if every one of its
            ' values was skipped.
            _ChangedRows += 1
        Next

        StatusText.Text = String.Format(Resources2.ResourceStrings.alJ(), _ChangedRows)

    End Sub

    ''' <summary>
    ''' Sets every selected non-key cell to Nothing and recomputes that row's alj value. Cells whose
    ''' column index is outside Fields are skipped.
    ''' </summary>
    Private Sub ClearSelectedCells(_Library As TglbLibrary)
        If GetControls(_Library)?.DataGrid Is Nothing OrElse GetControls(_Library).DataGrid.SelectedCells.Count = 0 Then Exit Sub
        If Not CommitVisibleGrids() Then Exit Sub

        For Each _CellInfo In GetControls(_Library).DataGrid.SelectedCells
            Dim _Row As TglbRow = TryCast(_CellInfo.Item, TglbRow)
            If _Row Is Nothing Then Continue For
            Dim _ColumnIndex As Integer = GetControls(_Library).DataGrid.Columns.IndexOf(_CellInfo.Column)
            If _ColumnIndex < 0 OrElse _ColumnIndex >= _Library.Fields.Count OrElse MirilioLibraryEditor.IsKeyField(_Library.Fields(_ColumnIndex)) Then Continue For
            _Row(_Library.Fields(_ColumnIndex)) = Nothing
            AcceptRowChanges(_Library, _Library.SelectedGroup, _Row)
        Next

        StatusText.Text = Resources2.ResourceStrings.ali()

    End Sub

    ''' <summary>
    ''' Copies down within each column: the topmost selected cell of a column gives its value to the
    ''' other selected cells of that column. For example, cells in rows 2, 4 and 7 of one column get
    ''' row 2's value in rows 4 and 7.
    ''' </summary>
    Private Sub FillDownSelectedCells(_Library As TglbLibrary)
        If _Library?.SelectedGroup Is Nothing OrElse GetControls(_Library).DataGrid Is Nothing OrElse GetControls(_Library).DataGrid.SelectedCells.Count = 0 Then Exit Sub
        If Not CommitVisibleGrids() Then Exit Sub

        ' Each selected cell becomes a record of cell, row and field index, where the column index
        ' counts as the field index. Cells with no row, with an index outside Fields, or on a key
        ' field are dropped.
        Dim _SelectedCells As IEnumerable(Of RuleCatalog.CellLocation(Of DataGridCellInfo, TglbRow, Integer)) = GetControls(_Library).DataGrid.SelectedCells _
            .Select(Function(_CellInfo) New RuleCatalog.CellLocation(Of DataGridCellInfo, TglbRow, Integer)(_CellInfo, TryCast(_CellInfo.Item, TglbRow), GetControls(_Library).DataGrid.Columns.IndexOf(_CellInfo.Column))) _
            .Where(Function(_CellRecord) _CellRecord.Row IsNot Nothing AndAlso _CellRecord.FieldIndex >= 0 AndAlso _CellRecord.FieldIndex < _Library.Fields.Count AndAlso Not MirilioLibraryEditor.IsKeyField(_Library.Fields(_CellRecord.FieldIndex)))
        Dim _SelectedCellsByColumn As List(Of IGrouping(Of Integer, RuleCatalog.CellLocation(Of DataGridCellInfo, TglbRow, Integer))) = _SelectedCells.GroupBy(Function(_CellRecord) _CellRecord.FieldIndex).ToList()
        Dim _RowsChanged As Boolean = False

        For Each _ColumnCells In _SelectedCellsByColumn
            ' Rows are ordered by their position in the group, not by the order in which they were
            ' selected.
            Dim _RowsInColumn As List(Of RuleCatalog.CellLocation(Of DataGridCellInfo, TglbRow, Integer)) = _ColumnCells.OrderBy(Function(_CellRecord) _Library.SelectedGroup.Items.IndexOf(_CellRecord.Row)).ToList()
            ' A column with only one selected cell has nothing to copy into.
            If _RowsInColumn.Count < 2 Then Continue For

            Dim _FieldName As String = _Library.Fields(_ColumnCells.Key)
            Dim _SourceValue As Object = Nothing
            ' If the source row has no value for the field, _SourceValue stays Nothing, and the
            ' target cells are set to Nothing.
            _RowsInColumn(0).Row.TryGetValue(_FieldName, _SourceValue)
            For Each _CellRecord In _RowsInColumn.Skip(1)
                _CellRecord.Row(_FieldName) = _SourceValue
                AcceptRowChanges(_Library, _Library.SelectedGroup, _CellRecord.Row)
                _RowsChanged = True
            Next
        Next

        If _RowsChanged Then StatusText.Text = Resources2.ResourceStrings.ali()
    End Sub

    ''' <summary>
    ''' Copies the selected rows and inserts the copies in their original order right after the last
    ''' selected row. For example, selections at rows 1 and 3 put the copies at rows 4 and 5.
    ''' </summary>
    Private Sub DuplicateSelected(_Library As TglbLibrary)

        If _Library?.SelectedGroup Is Nothing OrElse GetControls(_Library).DataGrid Is Nothing OrElse Not CommitVisibleGrids() Then Exit Sub
        Dim _SelectedRows As List(Of TglbRow) = GetSelectedRows(_Library)
        If _SelectedRows.Count = 0 Then Exit Sub

        ' If none of the selected rows is found in the group, DefaultIfEmpty yields Count - 1, so
        ' the copies are appended at the end.
        Dim _InsertIndex As Integer = _SelectedRows.Select(Function(_Row) _Library.SelectedGroup.Items.IndexOf(_Row)).Where(Function(_Index) _Index >= 0).DefaultIfEmpty(_Library.SelectedGroup.Items.Count - 1).Max() + 1
        For Each _Source In _SelectedRows
            Dim _Row As TglbRow = MirilioLibraryEditor.CreateRow(_Library, _Library.SelectedGroup)
            For Each _Field In _Library.Fields
                Dim _Value As Object = Nothing
                ' Fields missing from the source row get the c resource value.
                If _Source.TryGetValue(_Field, _Value) Then _Row(_Field) = _Value Else _Row(_Field) = Resources2.ResourceStrings.c()
            Next
            ' The alj value is computed before insertion, so the copy appears with its key already
            ' filled in.
            AcceptRowChanges(_Library, _Library.SelectedGroup, _Row)
            _Library.SelectedGroup.Items.Insert(_InsertIndex, _Row)
            _InsertIndex += 1
        Next

        StatusText.Text = Resources2.ResourceStrings.ali()

    End Sub

    ''' <summary>
    ''' Joins rows from the selected cells and the selected items without duplicates, then sorts
    ''' them by group position. A row not found in the group sorts first with index -1.
    ''' </summary>
    Private Function GetSelectedRows(_Library As TglbLibrary) As List(Of TglbRow)

        If _Library?.SelectedGroup Is Nothing OrElse GetControls(_Library).DataGrid Is Nothing Then Return New List(Of TglbRow)
        Dim _Rows As New List(Of TglbRow)
        Dim _RowSet As New HashSet(Of TglbRow)
        For Each _CellInfo In GetControls(_Library).DataGrid.SelectedCells
            Dim _Row As TglbRow = TryCast(_CellInfo.Item, TglbRow)
            If _Row IsNot Nothing AndAlso _RowSet.Add(_Row) Then _Rows.Add(_Row)
        Next
        For Each _ItemObject In GetControls(_Library).DataGrid.SelectedItems
            Dim _Row As TglbRow = TryCast(_ItemObject, TglbRow)
            If _Row IsNot Nothing AndAlso _RowSet.Add(_Row) Then _Rows.Add(_Row)
        Next
        Return _Rows.OrderBy(Function(_Row) _Library.SelectedGroup.Items.IndexOf(_Row)).ToList()

    End Function

    ''' <summary>
    ''' The paste row is the current item's row, else the first selected cell's row, else row 0.
    ''' </summary>
    Private Function FindPasteRowIndex(_Library As TglbLibrary) As Integer
        If _Library?.SelectedGroup Is Nothing OrElse GetControls(_Library).DataGrid Is Nothing Then Return 0
        Dim _Row As TglbRow = TryCast(GetControls(_Library).DataGrid.CurrentItem, TglbRow)
        If _Row IsNot Nothing Then
            Dim _Index As Integer = _Library.SelectedGroup.Items.IndexOf(_Row)
            If _Index >= 0 Then Return _Index
        End If
        If GetControls(_Library).DataGrid.SelectedCells.Count > 0 Then
            Dim _CellRow As TglbRow = TryCast(GetControls(_Library).DataGrid.SelectedCells(0).Item, TglbRow)
            If _CellRow IsNot Nothing Then
                Dim _Index As Integer = _Library.SelectedGroup.Items.IndexOf(_CellRow)
                If _Index >= 0 Then Return _Index
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' The paste field is the current column, else the first selected cell's column, else field 0.
    ''' This works because column order equals field order.
    ''' </summary>
    Private Function FindPasteFieldIndex(_Library As TglbLibrary) As Integer
        If GetControls(_Library)?.DataGrid Is Nothing Then Return 0
        If GetControls(_Library).DataGrid.CurrentColumn IsNot Nothing Then
            Dim _Index As Integer = GetControls(_Library).DataGrid.Columns.IndexOf(GetControls(_Library).DataGrid.CurrentColumn)
            If _Index >= 0 Then Return _Index
        End If
        If GetControls(_Library).DataGrid.SelectedCells.Count > 0 Then
            Dim _Index As Integer = GetControls(_Library).DataGrid.Columns.IndexOf(GetControls(_Library).DataGrid.SelectedCells(0).Column)
            If _Index >= 0 Then Return _Index
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Never returns Nothing for a table that is not Nothing. A missing entry is created and
    ''' stored, so callers can set DataGrid or GroupCombo on the result directly.
    ''' </summary>
    Private Function GetControls(_Library As TglbLibrary) As LibraryControls
        If _Library Is Nothing Then Return Nothing
        Dim _Controls As LibraryControls = Nothing
        If Not _ControlsByLibrary.TryGetValue(_Library, _Controls) Then
            _Controls = New LibraryControls()
            _ControlsByLibrary.Add(_Library, _Controls)
        End If
        Return _Controls
    End Function

    Private Function GetLibraryFromDataGrid(_DataGrid As DataGrid) As TglbLibrary
        If _DataGrid Is Nothing Then Return Nothing
        Return _Libraries.FirstOrDefault(Function(_Library) GetControls(_Library).DataGrid Is _DataGrid)
    End Function

    ''' <summary>
    ''' Recomputes alj for every row in every group, not only the shown group, and only when the
    ''' table has at least one key field.
    ''' </summary>
    Private Sub EnsureMemberFamilyValues(_Library As TglbLibrary)
        If _Library Is Nothing Then Exit Sub
        If Not _Library.Fields.Any(AddressOf MirilioLibraryEditor.IsKeyField) Then Exit Sub

        For Each _Group In _Library.Groups
            For Each _Row In _Group.Items
                AcceptRowChanges(_Library, _Group, _Row)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes the result of BuildRowKey into the alj field. Tables without any key field are left
    ''' unchanged.
    ''' </summary>
    Private Sub AcceptRowChanges(_Library As TglbLibrary, _Group As TglbGroup, _Row As TglbRow)
        If _Library Is Nothing OrElse _Row Is Nothing Then Exit Sub
        If _Library.Fields.Any(AddressOf MirilioLibraryEditor.IsKeyField) Then _Row(Resources2.ResourceStrings.alj()) = MirilioLibraryEditor.BuildRowKey(_Library, _Group, _Row)
    End Sub

    Private Sub DataGrid_RowEditEnding(_Sender As Object, _Event As DataGridRowEditEndingEventArgs)
        If _IsLoading OrElse _Event.EditAction <> DataGridEditAction.Commit Then Exit Sub
        StatusText.Text = Resources2.ResourceStrings.ali()
    End Sub

    ''' <summary>
    ''' Commits the open cell edit and then the row edit on every table's grid. A failed cell commit
    ''' skips the row commit, and the first failure stops the loop and returns False.
    ''' </summary>
    Private Function CommitVisibleGrids() As Boolean

        For Each _Library In _Libraries
            If GetControls(_Library).DataGrid IsNot Nothing Then
                If Not GetControls(_Library).DataGrid.CommitEdit(DataGridEditingUnit.Cell, True) OrElse Not GetControls(_Library).DataGrid.CommitEdit(DataGridEditingUnit.Row, True) Then
                    StatusText.Text = Resources2.ResourceStrings.alK()
                    Return False
                End If
                ' After a grid's edits are committed, that table's alj values are rebuilt, so they
                ' reflect the committed values.
                EnsureMemberFamilyValues(_Library)
            End If
        Next
        Return True

    End Function

    ''' <summary>
    ''' Tables without an alj field pass. Otherwise every row in each group needs a non-blank alj
    ''' value. Values must also be unique within the group after trimming, ignoring case, so "A1"
    ''' and " a1" clash.
    ''' </summary>
    Private Function ValidateMemberFamilyAssignments(_Library As TglbLibrary) As Boolean
        If _Library Is Nothing OrElse Not _Library.Fields.Any(Function(_Field) String.Equals(_Field, Resources2.ResourceStrings.alj(), StringComparison.OrdinalIgnoreCase)) Then Return True

        For Each _MemberFamilyGroup In _Library.Groups
            Dim _MemberFamilies As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each _Row In _MemberFamilyGroup.Items
                Dim _MemberFamilyValue As Object = Nothing
                If Not _Row.TryGetValue(Resources2.ResourceStrings.alj(), _MemberFamilyValue) OrElse _MemberFamilyValue Is Nothing OrElse String.IsNullOrWhiteSpace(_MemberFamilyValue.ToString()) Then
                    MessageBox.Show(String.Format(Resources2.ResourceStrings.alk(), _Library.DisplayName, _MemberFamilyGroup.Name), Resources2.ResourceStrings.Bl(), MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return False
                End If
                Dim _MemberFamilyKey As String = _MemberFamilyValue.ToString().Trim()
                If Not _MemberFamilies.Add(_MemberFamilyKey) Then
                    MessageBox.Show(String.Format(Resources2.ResourceStrings.alL(), _Library.DisplayName, _MemberFamilyKey, _MemberFamilyGroup.Name), Resources2.ResourceStrings.Bl(), MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return False
                End If
            Next
        Next
        Return True
    End Function

#End Region ' Events

#Region "Library Controls"

    ''' <summary>
    ''' Holds the controls built for one table tab. Entries exist only through GetControls.
    ''' </summary>
    Private Class LibraryControls

        Public Property DataGrid As DataGrid

        Public Property GroupCombo As ComboBox

    End Class

#End Region ' Library Controls

End Class
End Namespace
