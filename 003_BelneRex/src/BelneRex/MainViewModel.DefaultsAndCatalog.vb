' Backs the main window with default input values, release notes read from an embedded JSON
' resource, and a searchable catalog of IFC detailing rules built from the current settings.
' LoadRuleCatalog is the central step. It loads the catalog with a snapshot of settings from
' BuildCatalogSettings, replaces the rule collection, rebuilds the filtered, grouped view through
' ConfigureRuleView, and restores the previous selection by rule Id. After
' SubscribeCatalogRefresh, the view model listens to its own PropertyChanged and reloads the
' catalog when a name in _validPropertyNames changes. The search text, the result count and the
' selection share the view, which must be refreshed whenever the search text changes.
' OpenSupportMailDraft reuses the same state to build a diagnostics mail.
Option Strict On
Imports PatGen
Imports AlreTor
Imports AlreTor.Pat_Enums
Imports AlreTor.Tower_Structures
Imports AlreTor.Pat_Arm
Imports System.Windows.Input

Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Data
Imports RuleCatalog


Namespace BelneRex
Partial Public Class MainViewModel
    Inherits BaseViewModel

    ''' <summary>
    ''' Search text read by the view filter on every refresh; the setter stores Nothing as an empty
    ''' string.
    ''' </summary>
    Private _IFCDetailingRulesSearchText As String
    ''' <summary>
    ''' Default collection view over _IFCDetailingRules, replaced on every catalog load because each
    ''' load creates a new collection.
    ''' </summary>
    Private _IFCDetailingRulesView As ICollectionView
    ''' <summary>
    ''' Currently selected rule; its Id is carried across reloads so the selection survives a
    ''' catalog rebuild.
    ''' </summary>
    Private _SelectedIFCDetailingRule As FlatRule
    Private _IFCDetailingRuleResultCount As Integer
    Private _IFCDetailingRuleCatalogAvailable As Boolean
    ''' <summary>
    ''' Last successfully loaded catalog; set to Nothing when loading fails.
    ''' </summary>
    Private _IFCDetailingRuleCatalog As CatalogView
    Private _IFCDetailingRuleCatalogStatus As String
    Private _IFCDetailingRuleCatalogRevision As String
    Private _IFCDetailingRuleReviewedAgainstVersion As String
    ''' <summary>
    ''' Guards against attaching OnViewModelPropertyChanged twice, which would reload the catalog
    ''' twice per qualifying change.
    ''' </summary>
    Private _IFCDetailingRuleCatalogPropertyChangedSubscribed As Boolean
    ''' <summary>
    ''' Backing list for the view, recreated on each load instead of being cleared, so
    ''' ConfigureRuleView must run after every assignment.
    ''' </summary>
    Private _IFCDetailingRules As ObservableCollection(Of FlatRule)

    ''' <summary>
    ''' Sets the default values for the MainViewModel properties.
    ''' </summary>
    ''' <remarks>This method initializes various public variables with default values.</remarks>
    Sub SetDefaultValues()

        ' Resets the view model's inputs to a fresh state; collections are replaced with new
        ' instances rather than cleared, so any binding to the old ones stops seeing updates.
        MuffingHeight = 0

        'Clearance Tab
        NormalTowerID = 1

        ' Clamp values start at zero so no drop or offset applies until the user enters one.
        ClampDrop = 0
        ClampOffset = 0

        ClearanceTowerType = Pat_Arm.clearance_tower_type.Normal
        ' The circuit and clearance lists each start with exactly one entry, built from 1 and an
        ' empty string, so the grids are never empty.
        UI_CircuitList = New ObservableCollection(Of AlreTor.Pat_Arm.Circuit) From {New AlreTor.Pat_Arm.Circuit(1, String.Empty)}
        UI_ClearanceList = New ObservableCollection(Of AlreTor.Pat_Arm.Clearance) From {New AlreTor.Pat_Arm.Clearance(1, String.Empty)}
        TowerIFCMembers = New ObservableCollectionFast(Of Pat_IFC_Member)


        'Member Size Tab----------------------------------------------------------------
        TowerShape = AlreTor.Pat_Enums.TowerShapeEnum.Hshaped
        ' Member Size defaults: redundants on, extensions off, continuous redundants and panel CG
        ' on.
        DimensionType = Pat_Arm.eDim_Override.ByLine
        WithRedundants = True
        WithExtensions = False
        IsContinousRed = True
        UsePanelCG = True
        IncludePLSInsulators = False

        ' The unit system follows the PreferImperialUnits preference instead of a fixed value.
        UnitSystem = If(PreferImperialUnits, UnitSystemEnum.Imperial, UnitSystemEnum.Metric)

        ' Slope, panel and combination counts start at zero until tower data is loaded.
        nSlopes = 0
        nESlopes = 0
        nEPanels = 0
        nLegCombs = 0
        nTowCombs = 0

        ' All four wind directions start enabled.
        IsLeftWindEnabled = True
        IsRightWindEnabled = True
        IsBackWindEnabled = True
        IsFrontWindEnabled = True
        ShowTranLongModel = False

        TowCombSelected = Nothing

        ' Placeholder grid rows built from empty names (and -1 for the combination row) stand in
        ' until real rows exist.
        cbSlopesGridRow = New SlopeGrid("")
        cbPCopyGrid = New PanelGrid("")
        cbTowCombGridRow = New TowCombGrid(String.Empty, -1)

    End Sub

    ''' <summary>
    ''' Reads the release notes embedded in the assembly and turns them into display items,
    ''' filtering out developer-only content unless IsDevConfig is set.
    ''' </summary>
    Public Function LoadEmbeddedReleaseNotes() As ObservableCollection(Of ReleaseNoteDisplay)

        Dim v_assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()

        ' Finds the resource by a case-insensitive suffix match, so the namespace prefix the build
        ' gives the resource does not matter.
        Dim v_ResourceName As String = v_assembly.GetManifestResourceNames().FirstOrDefault(Function(x) x.EndsWith(".BracingLoadPoints2.Resources.ReleaseNotes.json", StringComparison.OrdinalIgnoreCase))

        ' A missing resource yields an empty list rather than an error.
        If String.IsNullOrEmpty(v_ResourceName) Then
            Return New ObservableCollection(Of ReleaseNoteDisplay)
        End If

        Using stream = v_assembly.GetManifestResourceStream(v_ResourceName),
              reader = New StreamReader(stream)

            Dim v_jsonString As String = reader.ReadToEnd()
            Dim v_Options = New System.Text.Json.JsonSerializerOptions() With {.PropertyNameCaseInsensitive = True,
                                                                               .ReadCommentHandling = System.Text.Json.JsonCommentHandling.Skip}

            Dim v_ReleaseNotes As New List(Of ReleaseNote)
            Dim v_Displays As New List(Of ReleaseNoteDisplay)

            Try

                ' If the JSON text is the literal null, Deserialize returns Nothing, which is
                ' handled next.
                v_ReleaseNotes = System.Text.Json.JsonSerializer.Deserialize(Of List(Of ReleaseNote))(v_jsonString, v_Options)

                If v_ReleaseNotes Is Nothing Then

                    Return New ObservableCollection(Of ReleaseNoteDisplay)


                End If

                ' The first note in the JSON list is treated as the current release, so the file
                ' must list the newest release first.
                Dim v_CurrentReleaseVersion As String = v_ReleaseNotes.FirstOrDefault?.RVersion


                For Each itm In v_ReleaseNotes

                    ' Drops Nothing entries and, outside developer configuration, features whose
                    ' Audience is "Developer" in any casing, then sorts by Order. For example,
                    ' orders 5, 2 and 9 where 9 is a developer feature become [2, 5] for a
                    ' standard user.
                    Dim v_VisibleFeatures = (If(itm.RFeatures, New List(Of ReleaseFeature)())).Where(Function(f) f IsNot Nothing AndAlso
                                            (IsDevConfig OrElse
                                             Not String.Equals(f.Audience, "Developer", StringComparison.OrdinalIgnoreCase))
                                        ).OrderBy(Function(f) f.Order).ToList()

                    ' Renumbers the visible features 1..n so gaps left by hidden features do not
                    ' show. In the example above, 2 and 5 become 1 and 2. This writes to the
                    ' deserialized feature objects themselves.
                    Dim v_Ordinal As Integer = 1

                    For Each itm2 In v_VisibleFeatures
                        itm2.Order = v_Ordinal
                        v_Ordinal += 1
                    Next

                    ' Case-insensitive keys, so sections named "Notes" and "notes" collapse to one
                    ' entry and the later value wins.
                    Dim v_VisibleSections As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)

                    If itm.RSections IsNot Nothing Then

                        For Each v_Section In itm.RSections

                            ' Developer sections are kept only in developer configuration;
                            ' ReleaseSectionRules decides which keys count as developer sections.
                            If IsDevConfig OrElse Not ReleaseSectionRules.IsDeveloperSection(v_Section.Key) Then

                                v_VisibleSections(v_Section.Key) = v_Section.Value

                            End If

                        Next
                    End If

                    ' Intro text is resolved per configuration by ResolveWhatsNewIntro, while both
                    ' raw intros are still copied for callers that need them.
                    v_Displays.Add(New ReleaseNoteDisplay() With {
                                       .RVersion = itm.RVersion,
                                       .RDate = itm.RDate,
                                       .RIntro = itm.ResolveWhatsNewIntro(IsDevConfig),
                                       .RStandardIntro = itm.RStandardIntro,
                                       .RDeveloperIntro = itm.RDeveloperIntro,
                                       .RDownloadUrl = itm.RDownloadUrl,
                                       .RState = itm.RState,
                                       .RMailAudienceMode = itm.RMailAudienceMode,
                                       .RFeatures = v_VisibleFeatures,
                                       .RSections = v_VisibleSections,
                                       .IsLatest = String.Equals(itm.RVersion, v_CurrentReleaseVersion, StringComparison.OrdinalIgnoreCase)
                                       })

                Next

            Catch ex As Exception

                ' Logs the failure under the "BP2.Json" logger; notes mapped before the exception
                ' stay in v_Displays.
                MemberTopology.AppGlobals.LoggerFor("BP2.Json").Error(ex, ex.Message)

                ' Appends one hard-coded note marked as latest, so the release notes view still
                ' has content after a parse failure.
                v_Displays.Add(New ReleaseNoteDisplay() With {
                                    .RVersion = "1.6.4",
                                    .RDate = New DateTime(2025, 1, 1),
                                    .RSections = New Dictionary(Of String, List(Of String)) From {{"Notes", New List(Of String) From {"You said great at the beginning of the year, a bug fix for the performance of the moduling height in broken leg combinations"}}},
                                    .IsLatest = True
                                    })
            End Try

            ' The stream and reader are disposed after this return, because it sits inside the
            ' Using block.
            Return New ObservableCollection(Of ReleaseNoteDisplay)(v_Displays)

        End Using

    End Function

    ''' <summary>
    ''' Search text bound to the rule search box; each accepted change refreshes the filtered view
    ''' and recounts the results.
    ''' </summary>
    Public Property IFCDetailingRulesSearchText As String
        Get
            Return _IFCDetailingRulesSearchText
        End Get
        Set(value As String)


            ' Checks the raw value first, then the value with Nothing turned into an empty string.
            ' While the field is still Nothing, setting Nothing returns at the first check.
            ' Setting "" then passes both checks, stores "", and raises a notification.
            If String.Equals(_IFCDetailingRulesSearchText, value, StringComparison.Ordinal) Then

                Return

            End If

            Dim v_NewValue As String = If(value, String.Empty)

            If String.Equals(_IFCDetailingRulesSearchText, v_NewValue, StringComparison.Ordinal) Then

                Return

            End If

            _IFCDetailingRulesSearchText = v_NewValue

            Me.NotifyPropertyChanged(NameOf(IFCDetailingRulesSearchText))

            If _IFCDetailingRulesView IsNot Nothing Then

                ' The filter delegate reads the search text at evaluation time, so the view must
                ' be refreshed explicitly for the new text to apply.
                _IFCDetailingRulesView.Refresh()

            End If

            ' Runs after the refresh so the count reflects the newly filtered items.
            UpdateResultCount()

        End Set
    End Property

    Public ReadOnly Property IFCDetailingRulesView As ICollectionView
        Get
            Return _IFCDetailingRulesView
        End Get
    End Property

    ''' <summary>
    ''' Typed As Object so the UI can bind any selected item. Values that are not a FlatRule are
    ''' stored as Nothing.
    ''' </summary>
    Public Property SelectedIFCDetailingRule As Object
        Get
            Return _SelectedIFCDetailingRule
        End Get
        Set(value As Object)

            ' Compares against the stored rule before the cast, so setting the same rule again
            ' raises no notification.
            If Object.Equals(Me.SelectedIFCDetailingRule, value) Then

                Return

            End If

            ' A non-FlatRule value, such as a group header, becomes Nothing. That clears the
            ' selection and notifies only if a rule was selected.
            Dim v_NewValue As FlatRule = TryCast(value, FlatRule)

            If Not Object.ReferenceEquals(_SelectedIFCDetailingRule, v_NewValue) Then

                _SelectedIFCDetailingRule = v_NewValue
                Me.NotifyPropertyChanged(NameOf(SelectedIFCDetailingRule))

            End If

        End Set
    End Property

    ''' <summary>
    ''' Number of rules that pass the current search filter; only UpdateResultCount sets it.
    ''' </summary>
    Public Property IFCDetailingRuleResultCount As Integer
        Get
            Return _IFCDetailingRuleResultCount
        End Get
        Private Set(value As Integer)

            If _IFCDetailingRuleResultCount = value Then

                Return

            End If

            _IFCDetailingRuleResultCount = value
            Me.NotifyPropertyChanged(NameOf(IFCDetailingRuleResultCount))

        End Set
    End Property

    ''' <summary>
    ''' True only after a successful LoadRuleCatalog and False after a failed one, so the UI can
    ''' tell an empty catalog from one that failed to load.
    ''' </summary>
    Public Property IFCDetailingRuleCatalogAvailable As Boolean
        Get
            Return _IFCDetailingRuleCatalogAvailable
        End Get
        Private Set(value As Boolean)

            If _IFCDetailingRuleCatalogAvailable = value Then

                Return

            End If

            _IFCDetailingRuleCatalogAvailable = value
            Me.NotifyPropertyChanged(NameOf(IFCDetailingRuleCatalogAvailable))

        End Set
    End Property

    ''' <summary>
    ''' Status message shown with the catalog. Like the revision and version setters below, it
    ''' stores Nothing as an empty string and notifies only on a real change.
    ''' </summary>
    Public Property IFCDetailingRuleCatalogStatus As String
        Get
            Return _IFCDetailingRuleCatalogStatus
        End Get
        Private Set(value As String)

            If String.Equals(_IFCDetailingRuleCatalogStatus, value, StringComparison.Ordinal) Then

                Return

            End If

            Dim v_NewValue As String = If(value, String.Empty)

            If Not String.Equals(_IFCDetailingRuleCatalogStatus, v_NewValue, StringComparison.Ordinal) Then

                _IFCDetailingRuleCatalogStatus = v_NewValue
                Me.NotifyPropertyChanged(NameOf(IFCDetailingRuleCatalogStatus))

            End If

        End Set
    End Property

    Public Property IFCDetailingRuleCatalogRevision As String
        Get
            Return _IFCDetailingRuleCatalogRevision
        End Get
        Private Set(value As String)

            If String.Equals(_IFCDetailingRuleCatalogRevision, value, StringComparison.Ordinal) Then

                Return

            End If

            Dim v_NewValue As String = If(value, String.Empty)

            If Not String.Equals(_IFCDetailingRuleCatalogRevision, v_NewValue, StringComparison.Ordinal) Then

                _IFCDetailingRuleCatalogRevision = v_NewValue
                Me.NotifyPropertyChanged(NameOf(IFCDetailingRuleCatalogRevision))

            End If

        End Set
    End Property

    Public Property IFCDetailingRuleReviewedAgainstVersion As String
        Get
            Return _IFCDetailingRuleReviewedAgainstVersion
        End Get
        Private Set(value As String)

            If String.Equals(_IFCDetailingRuleReviewedAgainstVersion, value, StringComparison.Ordinal) Then

                Return

            End If

            Dim v_NewValue As String = If(value, String.Empty)

            If Not String.Equals(_IFCDetailingRuleReviewedAgainstVersion, v_NewValue, StringComparison.Ordinal) Then

                _IFCDetailingRuleReviewedAgainstVersion = v_NewValue
                Me.NotifyPropertyChanged(NameOf(IFCDetailingRuleReviewedAgainstVersion))

            End If

        End Set
    End Property

    ''' <summary>
    ''' Hooks the view model's own PropertyChanged so qualifying setting changes rebuild the
    ''' catalog, then loads it once immediately. Calling it again adds no second handler but still
    ''' reloads.
    ''' </summary>
    Friend Sub SubscribeCatalogRefresh()

        If Not _IFCDetailingRuleCatalogPropertyChangedSubscribed Then

            ' The cast reaches the PropertyChanged event of the INotifyPropertyChanged
            ' implementation on the base class.
            AddHandler DirectCast(Me, INotifyPropertyChanged).PropertyChanged,
                New System.ComponentModel.PropertyChangedEventHandler(AddressOf OnViewModelPropertyChanged)
            _IFCDetailingRuleCatalogPropertyChangedSubscribed = True

        End If

        Me.LoadRuleCatalog()

    End Sub

    ''' <summary>
    ''' Detaches the handler attached by SubscribeCatalogRefresh; the loaded catalog and view stay
    ''' as they are.
    ''' </summary>
    Friend Sub UnsubscribeCatalogRefresh()

        If _IFCDetailingRuleCatalogPropertyChangedSubscribed Then

            ' A new delegate for the same method and instance compares equal to the one added, so
            ' RemoveHandler removes the original subscription.
            RemoveHandler DirectCast(Me, INotifyPropertyChanged).PropertyChanged,
                          New System.ComponentModel.PropertyChangedEventHandler(AddressOf OnViewModelPropertyChanged)
            _IFCDetailingRuleCatalogPropertyChangedSubscribed = False

        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the rule catalog from the embedded "ifc-detailing-rules.json" against the current
    ''' settings, then republishes the view, metadata, status and selection.
    ''' </summary>
    Friend Sub LoadRuleCatalog()

        ' Captures the selected rule's Id before the collection is replaced, because the old
        ' FlatRule instance does not belong to the new list.
        Dim v_PreferredRuleId As String = If(_SelectedIFCDetailingRule?.Id, String.Empty)

        Try

            Dim v_LoadedCatalog As CatalogView = RuleReportBuilder.LoadFromAssembly(GetType(MainViewModel).Assembly,
                                "ifc-detailing-rules.json",
                                BuildCatalogSettings())

            _IFCDetailingRuleCatalog = v_LoadedCatalog
            ' Copies the loaded rules into a new observable collection, which the view built next
            ' wraps.
            _IFCDetailingRules = New ObservableCollection(Of FlatRule)(v_LoadedCatalog.Rules)
            ' Must run before the selection is restored so bindings already point at the new view
            ' when the selection changes.
            ConfigureRuleView()
            Me.IFCDetailingRuleCatalogRevision = v_LoadedCatalog.Metadata.CatalogRevision
            Me.IFCDetailingRuleReviewedAgainstVersion = v_LoadedCatalog.Metadata.ReviewedAgainstAppVersion

            ' Categories are counted without regard to case. For example, rules in "Bolts",
            ' "bolts" and "Plates" give 3 rules across 2 categories.
            Dim v_DistinctCategoryCount As Integer = v_LoadedCatalog.Rules.Select(Function(f) f.Category).Distinct(StringComparer.OrdinalIgnoreCase).Count

            Me.IFCDetailingRuleCatalogStatus = String.Format("Loaded {0} IFC detailing rule(s) across {1} categor(ies).", v_LoadedCatalog.Rules.Count, v_DistinctCategoryCount)

            Me.IFCDetailingRuleCatalogAvailable = True

            ' Restores the selection by exact Id match. If the rule no longer exists,
            ' FirstOrDefault returns Nothing and the selection is cleared.
            Me.SelectedIFCDetailingRule = v_LoadedCatalog.Rules.FirstOrDefault(Function(f) String.Equals(f.Id, v_PreferredRuleId, StringComparison.Ordinal))

        Catch ex As Exception

            ' On any failure the catalog becomes unavailable and every dependent property is
            ' reset.
            Me.IFCDetailingRuleCatalogAvailable = False

            MemberTopology.AppGlobals.LoggerFor("BP2.RuleCatalog").Error(ex, String.Format("Failed to load IFC detailing rules.{0}{1}", vbCrLf, ex.Message))

            _IFCDetailingRuleCatalog = Nothing
            ' An empty collection, not Nothing, so ConfigureRuleView can still build a view and
            ' the result count drops to zero.
            _IFCDetailingRules = New ObservableCollection(Of FlatRule)()

            ConfigureRuleView()

            Me.SelectedIFCDetailingRule = Nothing
            Me.IFCDetailingRuleCatalogRevision = String.Empty
            Me.IFCDetailingRuleReviewedAgainstVersion = String.Empty
            Me.IFCDetailingRuleCatalogStatus = "IFC detailing rules could not be loaded."

        End Try

    End Sub

    ''' <summary>
    ''' Opens a feedback mail addressed by the catalog report builder, falling back to the clipboard
    ''' and then to a message box.
    ''' </summary>
    Friend Sub OpenSupportMailDraft()

        ' The diagnostics report and mail are built outside the Try, so only errors from starting
        ' the mail client are handled below.
        Dim v_FeedbackPayload As MailDraft = RuleReportBuilder.BuildReportMail(Me.BuildDiagnosticsReport())

        Try

            ' UseShellExecute hands the mailto URI to whatever handler the system registers for
            ' it; without it, Process.Start cannot open a URI.
            Dim v_Psi As New System.Diagnostics.ProcessStartInfo(v_FeedbackPayload.MailtoUri) With {
                                .UseShellExecute = True
                                }

            System.Diagnostics.Process.Start(v_Psi)

        Catch ex As Exception

            MemberTopology.AppGlobals.LoggerFor("BP2.RuleCatalog").Error(ex, String.Format("Failed to open the default mail client for IFC detailing feedback.{0}{1}", vbCrLf, ex.Message))

            ' Lays the draft out as To, CC and Subject lines, a blank line, then the body, so it
            ' can be pasted straight into an email.
            Dim v_ClipboardText As String = String.Format("To: {0}{1}CC: {2}{3}Subject: {4}{5}{6}{7}", v_FeedbackPayload.Recipient, vbCrLf, v_FeedbackPayload.Cc, vbCrLf, v_FeedbackPayload.Subject, vbCrLf, vbCrLf, v_FeedbackPayload.Body)
            Dim v_ClipboardCopied As Boolean = False

            Try

                ' The clipboard can fail when another process holds it, so the failure is logged
                ' and the code moves on to the message.
                System.Windows.Clipboard.SetText(v_ClipboardText)
                v_ClipboardCopied = True

            Catch clipboardEx As Exception

                MemberTopology.AppGlobals.LoggerFor("BP2.RuleCatalog").Error(clipboardEx, String.Format("Failed to copy IFC detailing feedback draft to the clipboard.{0}{1}", vbCrLf, clipboardEx.Message))

            End Try

            ' If the copy succeeded, the message points to the clipboard text. Otherwise it lists
            ' the recipient, CC and subject so the user can write the mail by hand.
            System.Windows.MessageBox.Show(If(v_ClipboardCopied, "Unable to open a mail draft automatically. The prepared feedback text was copied to the clipboard so it can be pasted into an email to the development team.", String.Format("Unable to open a mail draft automatically. Please email {0}" & vbCrLf & "CC: {1}" & vbCrLf & "Subject: {2}", v_FeedbackPayload.Recipient, v_FeedbackPayload.Cc, v_FeedbackPayload.Subject)), "IFC Detailing Rule Feedback", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning)

        End Try

    End Sub

    ''' <summary>
    ''' Wraps the current rule collection in its default collection view, with the search filter,
    ''' grouping by Category and sorting by Category then Title. Sorting on Category first keeps the
    ''' groups in alphabetical order.
    ''' </summary>
    Private Sub ConfigureRuleView()

        ' GetDefaultView returns a different view for each new collection, which is why the view
        ' is reconfigured after every load.
        _IFCDetailingRulesView = CollectionViewSource.GetDefaultView(_IFCDetailingRules)
        _IFCDetailingRulesView.Filter = AddressOf MatchesRuleSearch
        ' Clears existing descriptions so that a view that is reused gets no duplicate groups or
        ' sort keys.
        _IFCDetailingRulesView.GroupDescriptions.Clear()
        _IFCDetailingRulesView.GroupDescriptions.Add(New PropertyGroupDescription(NameOf(FlatRule.Category)))
        _IFCDetailingRulesView.SortDescriptions.Clear()
        _IFCDetailingRulesView.SortDescriptions.Add(New SortDescription(NameOf(FlatRule.Category), ListSortDirection.Ascending))
        _IFCDetailingRulesView.SortDescriptions.Add(New SortDescription(NameOf(FlatRule.Title), ListSortDirection.Ascending))

        ' Bindings hold the old view until this notification, because the property has no setter.
        Me.NotifyPropertyChanged(NameOf(IFCDetailingRulesView))
        UpdateResultCount()

    End Sub

    ''' <summary>
    ''' Filter predicate for the view; items that are not a FlatRule reach MatchesSearch as Nothing.
    ''' </summary>
    Private Function MatchesRuleSearch(item As Object) As Boolean

        Return RuleReportBuilder.MatchesSearch(TryCast(item, FlatRule), IFCDetailingRulesSearchText)

    End Function

    Private Sub UpdateResultCount()

        ' ICollectionView is only non-generically enumerable, so Cast(Of Object) is needed to
        ' count the filtered items; with no view yet the count is 0.
        Me.IFCDetailingRuleResultCount = If(_IFCDetailingRulesView Is Nothing, 0, _IFCDetailingRulesView.Cast(Of Object)().Count())

    End Sub

    ''' <summary>
    ''' Reloads the catalog only for property names in _validPropertyNames. Notifications that
    ''' LoadRuleCatalog raises itself also pass through this filter.
    ''' </summary>
    Private Sub OnViewModelPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)

        If e Is Nothing OrElse Not _validPropertyNames.Contains(e.PropertyName) Then

            Return

        End If

        Me.LoadRuleCatalog()

    End Sub

    ''' <summary>
    ''' Collects the settings that the catalog loader checks the rules against, each passed with its
    ''' property name, a readable label and a display string.
    ''' </summary>
    Private Function BuildCatalogSettings() As System.Collections.Generic.List(Of SettingDisplayItem)

        Dim v_Settings As New List(Of SettingDisplayItem)

        Me.AddEntry(v_Settings, NameOf(AngleBackmarkGroup), "Angle Backmark Group", AngleBackmarkGroup)
        ' Numeric values with a unit go through String.Format with the current culture, so decimal
        ' separators follow the user's locale.
        Me.AddEntry(v_Settings, NameOf(FlangeClearanceGap), "Flange Clearance Gap", String.Format("{0} mm", FlangeClearanceGap))
        ' The piece mark number is formatted with the invariant culture so it never gets
        ' culture-specific digit grouping.
        Me.AddEntry(v_Settings, NameOf(FirstSylezaMarkNo), "First Syleza Piece Mark", FirstSylezaMarkNo.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Me.AddEntry(v_Settings, NameOf(IFC_ConnectionsMode), "IFC Connections Mode", ToYesNoText(IFC_ConnectionsMode))
        ' "Auto" in any casing becomes "Auto", a Nothing or whitespace value becomes "<blank>",
        ' and anything else is trimmed and given " mm". For example, " 25 " becomes "25 mm".
        Me.AddEntry(v_Settings, NameOf(ArmTipBendLength), "Arm Tip Bend Length", If(String.Equals(If(ArmTipBendLength, String.Empty), "Auto", StringComparison.OrdinalIgnoreCase), "Auto", If(String.IsNullOrWhiteSpace(ArmTipBendLength), "<blank>", ArmTipBendLength.Trim() & " mm")))
        Me.AddEntry(v_Settings, NameOf(ArmTipPlateWidth), "Arm Tip Plate Width", String.Format("{0} mm", ArmTipPlateWidth))
        Me.AddEntry(v_Settings, NameOf(PeakPlateWidth), "Peak Plate Width", String.Format("{0} mm", PeakPlateWidth))
        Me.AddEntry(v_Settings, NameOf(BackmarkSideMode), "Backmark Side Mode", BackmarkSideMode)
        Me.AddEntry(v_Settings, NameOf(ShowBackmarkLinesForAllMembers), "Show Backmark Lines For All Members", ToYesNoText(ShowBackmarkLinesForAllMembers))
        Me.AddEntry(v_Settings, NameOf(ShowBackmarkLinesByDefault), "Show Backmark Lines By Default", ToYesNoText(ShowBackmarkLinesByDefault))
        Me.AddEntry(v_Settings, NameOf(IFCConnectionMoveOffsetMillimeters), "IFC Connection Move Offset", String.Format("{0} mm", IFCConnectionMoveOffsetMillimeters))
        Me.AddEntry(v_Settings, NameOf(ThicknessOffsetDifferenceRuleLength), "Thickness Offset Rule Length", String.Format("{0} mm", ThicknessOffsetDifferenceRuleLength))
        Me.AddEntry(v_Settings, NameOf(ThicknessOffsetDifferenceRuleOffset), "Thickness Offset Rule Offset", String.Format("{0} mm", ThicknessOffsetDifferenceRuleOffset))
        Me.AddEntry(v_Settings, NameOf(CheckSymmetryMemberLengthDifference), "Check Symmetry Member Length Difference", ToYesNoText(CheckSymmetryMemberLengthDifference))
        Me.AddEntry(v_Settings, NameOf(CheckNonRedundantSymmetryMemberLengthDifference), "Check Non Redundant Symmetry Member Length Difference", ToYesNoText(CheckNonRedundantSymmetryMemberLengthDifference))
        Me.AddEntry(v_Settings, NameOf(MemberFamilyAssignmentType), "Member Family Assignment Mode", MemberFamilyAssignmentType)
        Me.AddEntry(v_Settings, NameOf(RemoveTeklaObjects), "Remove Tekla Objects", ToYesNoText(RemoveTeklaObjects))
        Me.AddEntry(v_Settings, NameOf(RefreshTeklaView), "Refresh Tekla View", ToYesNoText(RefreshTeklaView))
        Me.AddEntry(v_Settings, NameOf(DisplayTeklaConfirm), "Display Tekla Confirm", ToYesNoText(DisplayTeklaConfirm))
        Me.AddEntry(v_Settings, NameOf(OpenIFCFile), "Open IFC File", ToYesNoText(OpenIFCFile))
        Me.AddEntry(v_Settings, NameOf(AutoUploadDesignExcelFile), "Auto Upload Design Excel File", ToYesNoText(AutoUploadDesignExcelFile))
        Me.AddEntry(v_Settings, NameOf(AutoCreateGADrawings), "Auto Create GA Drawings", ToYesNoText(AutoCreateGADrawings))
        Me.AddEntry(v_Settings, NameOf(AutoExportPDF), "Auto Export PDF", ToYesNoText(AutoExportPDF))
        Me.AddEntry(v_Settings, NameOf(AutoConnectSyleza), "Auto Connect Syleza", ToYesNoText(AutoConnectSyleza))
        Me.AddEntry(v_Settings, NameOf(SaveSylezaRefPoints), "Save Syleza Ref Points", ToYesNoText(SaveSylezaRefPoints))
        Me.AddEntry(v_Settings, NameOf(MirilioDiagnosticsEnabled), "Mirilio Debug Logging Enabled", ToYesNoText(MirilioDiagnosticsEnabled))
        Me.AddEntry(v_Settings, NameOf(IsFlangeMeshEnabled), "Show Flange Mesh", ToYesNoText(IsFlangeMeshEnabled))
        Me.AddEntry(v_Settings, NameOf(IsWireframeEnabled), "Show Wireframe", ToYesNoText(IsWireframeEnabled))
        Me.AddEntry(v_Settings, NameOf(ShowBoltHoleMarkers), "Show Bolt Hole Markers", ToYesNoText(ShowBoltHoleMarkers))
        Me.AddEntry(v_Settings, NameOf(HideRedundantsInIFCViewer), "Hide Redundants In IFC Members Viewer", ToYesNoText(HideRedundantsInIFCViewer))
        Me.AddEntry(v_Settings, NameOf(EffectiveMirilioIncrementalCalculationMode), "Mirilio Calculation Mode", EffectiveMirilioIncrementalCalculationMode.ToString())

        ' Member-level entries come last and depend on the currently selected IFC member.
        Me.AddMemberSettings(v_Settings)

        Return v_Settings

    End Function

    ''' <summary>
    ''' Adds entries that describe the selected IFC member. Most are added twice, under a key with
    ''' the "SelectedIFCMember" prefix and a key without it, both with the same label and value.
    ''' </summary>
    Private Sub AddMemberSettings(target As System.Collections.Generic.List(Of SettingDisplayItem))

        ' A member counts as selected only if its MemberNum is not blank; otherwise every member
        ' entry reads "Not captured".
        Dim v_SelectedIFCMember As AlreTor.Pat_IFC_Member = If(Me.SelectedIFCMember IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(Me.SelectedIFCMember.MemberNum),
                                                               Me.SelectedIFCMember,
                                                               Nothing)
        Dim v_NotCaptured As String = "Not captured"
        ' Uses the UI flange direction text when present and the enum name otherwise, then
        ' normalizes it through NormalizeTypeName.
        Dim v_SelectedIFCMemberFlangeDirection As String = If(v_SelectedIFCMember Is Nothing,
                                                              v_NotCaptured,
                                                              NormalizeTypeName(If(v_SelectedIFCMember.UI_FlangeDirection, v_SelectedIFCMember.FlangeDirection.ToString())))
        Dim v_SelectedIFCMemberAngleSection As String = If(v_SelectedIFCMember Is Nothing,
                                                           v_NotCaptured,
                                                           If(v_SelectedIFCMember.UI_AngleSection, String.Empty))
        Dim v_SelectedIFCMemberAngleSize As String = v_NotCaptured

        ' The angle size needs both DesignGroupData and its TGProfile; if either is missing, the
        ' value stays "Not captured".
        If v_SelectedIFCMember IsNot Nothing AndAlso v_SelectedIFCMember.DesignGroupData IsNot Nothing AndAlso v_SelectedIFCMember.DesignGroupData.TGProfile IsNot Nothing Then
            v_SelectedIFCMemberAngleSize = NormalizeStatus(v_SelectedIFCMember.DesignGroupData.TGProfile.AngleType)
        End If

        Dim v_SelectedIFCMemberBolt As AlreTor.BoltParameters = If(v_SelectedIFCMember Is Nothing, Nothing, v_SelectedIFCMember.DesignGroupData?.BoltParameters)
        ' Formats the bolt as a comma-separated line. D, E1, E, P and S are rounded to whole
        ' numbers, while DH keeps up to two decimals, so a hole of 17.5 shows as DH=17.5 and 18
        ' shows as DH=18.
        Dim v_SelectedIFCMemberBoltDefinition As String = If(
            v_SelectedIFCMember Is Nothing,
            v_NotCaptured,
            If(v_SelectedIFCMemberBolt Is Nothing,
            "Not captured",
            String.Format("{0}, D={1:0}, DH={2:0.##}, E1={3:0}, E={4:0}, P={5:0}, S={6:0}, {7}",
                                  v_SelectedIFCMemberBolt.Label,
                                  v_SelectedIFCMemberBolt.Diameter,
                                  v_SelectedIFCMemberBolt.HoleDiameter,
                                  v_SelectedIFCMemberBolt.RolledEdgeDistance,
                                  v_SelectedIFCMemberBolt.ShearEdgeDistance,
                                  v_SelectedIFCMemberBolt.Pitch,
                                  v_SelectedIFCMemberBolt.OperationalDistance,
                                  If(v_SelectedIFCMemberBolt.IsDefined, "Defined", "Not defined"))))

        Me.AddEntry(target, "SelectedIFCMemberFlangeDirection", "Selected IFC Member Flange Direction", v_SelectedIFCMemberFlangeDirection)
        Me.AddEntry(target, "FlangeDirection", "Selected IFC Member Flange Direction", v_SelectedIFCMemberFlangeDirection)
        Me.AddEntry(target, "SelectedIFCMemberAngleSection", "Selected IFC Member Angle Section", v_SelectedIFCMemberAngleSection)
        Me.AddEntry(target, "SelectedIFCMemberAngleSize", "Selected IFC Member Angle Size", v_SelectedIFCMemberAngleSize)
        Me.AddEntry(target, "SelectedIFCMemberBoltDefinition", "Selected IFC Member Bolt Definition", v_SelectedIFCMemberBoltDefinition)
        Me.AddEntry(target, "SelectedIFCMemberIsAutoStartThicknessOffsetEnabled", "Selected IFC Member Auto Start Thickness Offset", If(v_SelectedIFCMember Is Nothing, v_NotCaptured, ToYesNoText(v_SelectedIFCMember.IsAutoStartThicknessOffsetEnabled)))
        Me.AddEntry(target, "IsAutoStartThicknessOffsetEnabled", "Selected IFC Member Auto Start Thickness Offset", If(v_SelectedIFCMember Is Nothing, v_NotCaptured, ToYesNoText(v_SelectedIFCMember.IsAutoStartThicknessOffsetEnabled)))
        Me.AddEntry(target, "SelectedIFCMemberStartThicknessOffset", "Start Thickness Offset", If(v_SelectedIFCMember Is Nothing, v_NotCaptured, String.Format("{0} mm", v_SelectedIFCMember.UI_StartThicknessOffset)))
        Me.AddEntry(target, "StartThicknessOffset", "Start Thickness Offset", If(v_SelectedIFCMember Is Nothing, v_NotCaptured, String.Format("{0} mm", v_SelectedIFCMember.UI_StartThicknessOffset)))
        Me.AddEntry(target, "SelectedIFCMemberIsAutoEndThicknessOffsetEnabled", "Selected IFC Member Auto End Thickness Offset", If(v_SelectedIFCMember Is Nothing, v_NotCaptured, ToYesNoText(v_SelectedIFCMember.IsAutoEndThicknessOffsetEnabled)))
        Me.AddEntry(target, "IsAutoEndThicknessOffsetEnabled", "Selected IFC Member Auto End Thickness Offset", If(v_SelectedIFCMember Is Nothing, v_NotCaptured, ToYesNoText(v_SelectedIFCMember.IsAutoEndThicknessOffsetEnabled)))
        Me.AddEntry(target, "SelectedIFCMemberEndThicknessOffset", "End Thickness Offset", If(v_SelectedIFCMember Is Nothing, v_NotCaptured, String.Format("{0} mm", v_SelectedIFCMember.UI_EndThicknessOffset)))
        Me.AddEntry(target, "EndThicknessOffset", "End Thickness Offset", If(v_SelectedIFCMember Is Nothing, v_NotCaptured, String.Format("{0} mm", v_SelectedIFCMember.UI_EndThicknessOffset)))
        Me.AddEntry(target, "SelectedIFCMemberIsAutoAxisStartOffsetEnabled", "Selected IFC Member Auto Axis Start Offset", If(v_SelectedIFCMember Is Nothing, v_NotCaptured, ToYesNoText(v_SelectedIFCMember.IsAutoAxisStartOffsetEnabled)))
        Me.AddEntry(target, "IsAutoAxisStartOffsetEnabled", "Selected IFC Member Auto Axis Start Offset", If(v_SelectedIFCMember Is Nothing, v_NotCaptured, ToYesNoText(v_SelectedIFCMember.IsAutoAxisStartOffsetEnabled)))
        Me.AddEntry(target, "SelectedIFCMemberStartAxisOffset", "Selected IFC Member Start Axis Offset", If(v_SelectedIFCMember Is Nothing, v_NotCaptured, String.Format("{0} mm", v_SelectedIFCMember.UI_AxisStartOffset)))
        Me.AddEntry(target, "StartAxisOffset", "Selected IFC Member Start Axis Offset", If(v_SelectedIFCMember Is Nothing, v_NotCaptured, String.Format("{0} mm", v_SelectedIFCMember.UI_AxisStartOffset)))
        Me.AddEntry(target, "SelectedIFCMemberIsAutoAxisEndOffsetEnabled", "Selected IFC Member Auto Axis End Offset", If(v_SelectedIFCMember Is Nothing, v_NotCaptured, ToYesNoText(v_SelectedIFCMember.IsAutoAxisEndOffsetEnabled)))
        Me.AddEntry(target, "IsAutoAxisEndOffsetEnabled", "Selected IFC Member Auto Axis End Offset", If(v_SelectedIFCMember Is Nothing, v_NotCaptured, ToYesNoText(v_SelectedIFCMember.IsAutoAxisEndOffsetEnabled)))
        Me.AddEntry(target, "SelectedIFCMemberEndAxisOffset", "Selected IFC Member End Axis Offset", If(v_SelectedIFCMember Is Nothing, v_NotCaptured, String.Format("{0} mm", v_SelectedIFCMember.UI_AxisEndOffset)))
        Me.AddEntry(target, "EndAxisOffset", "Selected IFC Member End Axis Offset", If(v_SelectedIFCMember Is Nothing, v_NotCaptured, String.Format("{0} mm", v_SelectedIFCMember.UI_AxisEndOffset)))
        Me.AddEntry(target, "SelectedIFCMemberIsFlangeABSwapped", "Selected IFC Member Flanges AB Swapped", If(v_SelectedIFCMember Is Nothing, v_NotCaptured, ToYesNoText(v_SelectedIFCMember.IsFlangeABSwapped)))
        Me.AddEntry(target, "IsFlangeABSwapped", "Selected IFC Member Flanges AB Swapped", If(v_SelectedIFCMember Is Nothing, v_NotCaptured, ToYesNoText(v_SelectedIFCMember.IsFlangeABSwapped)))
        Me.AddEntry(target, "SelectedIFCMemberIsHorizontalFlangeDown", "Selected IFC Member Horizontal Flange Down", If(v_SelectedIFCMember Is Nothing, v_NotCaptured, ToYesNoText(v_SelectedIFCMember.IsHorizontalFlangeDown)))
        Me.AddEntry(target, "IsHorizontalFlangeDown", "Selected IFC Member Horizontal Flange Down", If(v_SelectedIFCMember Is Nothing, v_NotCaptured, ToYesNoText(v_SelectedIFCMember.IsHorizontalFlangeDown)))
        Me.AddEntry(target, "SelectedIFCMemberIsHorizontalFlangeDownUserDefined", "Selected IFC Member User Defined Horizontal Flange Down", If(v_SelectedIFCMember Is Nothing, v_NotCaptured, ToYesNoText(v_SelectedIFCMember.IsHorizontalFlangeDownUserDefined)))
        Me.AddEntry(target, "IsHorizontalFlangeDownUserDefined", "Selected IFC Member User Defined Horizontal Flange Down", If(v_SelectedIFCMember Is Nothing, v_NotCaptured, ToYesNoText(v_SelectedIFCMember.IsHorizontalFlangeDownUserDefined)))
        ' The backmark and viewer-hidden entries are added only under their prefixed keys.
        Me.AddEntry(target, "SelectedIFCMemberIsBackmarkEnabled", "Selected IFC Member Backmark Enabled", If(v_SelectedIFCMember Is Nothing, v_NotCaptured, ToYesNoText(v_SelectedIFCMember.IsBackmarkEnabled)))
        Me.AddEntry(target, "SelectedIFCIsHiddenInViewer", "Selected IFC Member Hidden In Viewer", If(v_SelectedIFCMember Is Nothing, v_NotCaptured, ToYesNoText(v_SelectedIFCMember.IsHiddenInViewer)))

    End Sub

    ''' <summary>
    ''' Collects the session details sent with support feedback: app and catalog versions, project,
    ''' selection, environment and current settings.
    ''' </summary>
    Private Function BuildDiagnosticsReport() As ProjectSession

        Dim v_TowerCombinationText As String = String.Empty

        If TowCombSelected IsNot Nothing Then

            ' Produces, for example, "TC1 (ID 3) - Main" for name TC1, ID 3 and description Main.
            ' A blank description drops the " - Main" part.
            v_TowerCombinationText = String.Concat(String.Format("{0} (ID {1})", TowCombSelected.TCName, TowCombSelected.ID),
                                                   If(String.IsNullOrWhiteSpace(TowCombSelected.Description),
                                                      String.Empty,
                                                      String.Format(" - {0}", TowCombSelected.Description)))

        End If

        Dim v_SelectedMemberText As String = String.Empty

        If Me.SelectedIFCMember IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(Me.SelectedIFCMember.MemberNum) Then

            ' The member summary uses the same non-blank MemberNum test as AddMemberSettings, so
            ' the report and the settings list agree on whether a member is selected.
            v_SelectedMemberText = String.Format("Panel {0}, Member {1} ({2}, {3}, {4})",
                                                 Me.SelectedIFCMember.PanelID,
                                                 Me.SelectedIFCMember.MemberNum,
                                                 Me.SelectedIFCMember.Name,
                                                 Me.SelectedIFCMember.MClass,
                                                 DirectCast(Me.SelectedIFCMember, AlreTor.Pat_Member).Surface)

        End If

        ' Left as Nothing when there is no member collection, so the report can tell "no data"
        ' from a count of zero.
        Dim v_ActiveIFCMemberCount As Integer? = Nothing

        If TowerIFCMembers IsNot Nothing Then

            v_ActiveIFCMemberCount = AlreTor.Pat_IFC_Member.ToMemberList(TowerIFCMembers).Count

        End If

        Dim v_Payload As New ProjectSession()

        v_Payload.AppVersion = AppVersion
        v_Payload.CatalogRevision = Me.IFCDetailingRuleCatalogRevision
        ' Removes every trailing asterisk from the window title. For example, "Tower A*" becomes
        ' "Tower A".
        v_Payload.ProjectName = If(Me.Title, String.Empty).TrimEnd("*"c)
        v_Payload.TowerCombination = v_TowerCombinationText
        v_Payload.SelectedRuleId = _SelectedIFCDetailingRule?.Id
        v_Payload.SelectedRuleTitle = _SelectedIFCDetailingRule?.Title
        v_Payload.SelectedMember = v_SelectedMemberText
        v_Payload.ActiveIFCMemberCount = v_ActiveIFCMemberCount
        v_Payload.CalculationMode = Me.EffectiveMirilioIncrementalCalculationMode.ToString()
        v_Payload.OperatingSystem = Environment.OSVersion.VersionString
        ' Reports the process bitness, which can differ from the operating system's on a 64-bit
        ' machine.
        v_Payload.ProcessBitness = If(Environment.Is64BitProcess, "x64", "x86")
        v_Payload.ClrVersion = Environment.Version.ToString()
        v_Payload.CultureName = System.Globalization.CultureInfo.CurrentUICulture.Name
        v_Payload.UnitSystem = Me.UnitSystem.ToString()
        ' The settings snapshot comes from LoadEntries, not from BuildCatalogSettings.
        v_Payload.CurrentSettings = Me.LoadEntries()

        Return v_Payload

    End Function

End Class
End Namespace
