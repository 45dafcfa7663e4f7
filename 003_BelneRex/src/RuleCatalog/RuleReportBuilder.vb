' Turns a JSON settings guide, embedded as a resource or passed as text, into a flat, ordered list
' of rules for display and search, and drafts feedback mails about it. Loading runs from resource
' lookup through ParseCatalog, which deserializes the JSON, gathers every problem from
' ValidateDocument and only then maps each rule with MapRule. MapRule relies on validation having
' passed, because it trims fields and lists without null checks. Setting display items supplied by
' the caller are keyed once in BuildSettingLookup and joined to each rule through its setting
' keys. The filtering and mail parts are separate entry points that share the single-line
' normalizing and truncating helpers near the end.
Imports System.IO
Imports System.Net.Mail
Imports System.Reflection
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Text.RegularExpressions

Namespace RuleCatalog
''' <summary>
''' Module-level state is limited to the shared serializer options and constants, so every function
''' can be called independently and in any order.
''' </summary>
Friend Module RuleReportBuilder
#Region " File Loading "
    ''' <summary>
    ''' Reads the resource from the assembly running this code; see LoadFromAssembly for the
    ''' matching rules.
    ''' </summary>
    Friend Function LoadFromExecutingAssembly(ByVal resourceName As String,
                           Optional ByVal settings As IEnumerable(Of SettingDisplayItem) = Nothing) As CatalogView
        Return LoadFromAssembly(Assembly.GetExecutingAssembly(), resourceName, settings)
    End Function
    ''' <summary>
    ''' Finds exactly one manifest resource whose name ends with the given name, reads it as text
    ''' and parses it into a catalog view; any lookup or parse failure is raised as an exception,
    ''' not returned.
    ''' </summary>
    Friend Function LoadFromAssembly(ByVal sourceAssembly As Assembly,
                           ByVal resourceName As String,
                           Optional ByVal settings As IEnumerable(Of SettingDisplayItem) = Nothing) As CatalogView

        If sourceAssembly Is Nothing Then
            Throw New ArgumentNullException(NameOf(sourceAssembly))
        End If

        If String.IsNullOrWhiteSpace(resourceName) Then
            Throw New ArgumentException("Resource name cannot be empty.", NameOf(resourceName))
        End If

        ' Suffix matching lets callers pass a short name instead of the fully qualified resource
        ' name; the comparison ignores case and leading or trailing spaces in the argument.
        Dim matches = sourceAssembly.GetManifestResourceNames().
        Where(Function(x) x.EndsWith(resourceName.Trim(), StringComparison.OrdinalIgnoreCase)).
        ToList()

        If matches.Count = 0 Then
            Throw New FileNotFoundException(String.Format(
                                                     "Settings guide resource '{0}' was not found.",
                                                     resourceName.Trim()))
        End If
        ' A suffix can match several resources, for example two resources in different namespaces
        ' ending in the same file name, so an ambiguous name is rejected rather than picking the
        ' first.
        If matches.Count > 1 Then
            Throw New InvalidDataException(String.Format(
                                               "Settings guide resource '{0}' was found more than once.",
                                               resourceName.Trim()))
        End If

        Using stream = sourceAssembly.GetManifestResourceStream(matches(0))
            If stream Is Nothing Then
                Throw New InvalidDataException("The settings guide resource stream could not be opened.")
            End If

            ' Byte order mark detection is on, so a resource saved with a UTF-16 BOM is still
            ' decoded correctly; UTF-8 is used only when no BOM is found.
            Using reader = New StreamReader(stream, Encoding.UTF8, True)
                Return ParseCatalog(reader.ReadToEnd(), settings)
            End Using
        End Using
    End Function
    ''' <summary>
    ''' ValidateDocument accepts only documents whose metadata schemaVersion equals this value.
    ''' </summary>
    Friend Const SupportedSchemaVersion As Integer = 1
    ''' <summary>
    ''' Property names match regardless of case, comments and trailing commas are tolerated, but any
    ''' JSON property with no matching member makes deserialization fail, so misspelled keys surface
    ''' as errors instead of being silently dropped.
    ''' </summary>
    Private ReadOnly JsonOptions As New JsonSerializerOptions() With {
        .PropertyNameCaseInsensitive = True,
        .ReadCommentHandling = JsonCommentHandling.Skip,
        .AllowTrailingCommas = True,
        .UnmappedMemberHandling = JsonUnmappedMemberHandling.Disallow
    }
    ''' <summary>
    ''' Parses, validates and flattens the guide text; throws InvalidDataException for blank input,
    ''' malformed JSON or any validation error, and ArgumentException from BuildSettingLookup for
    ''' bad setting items.
    ''' </summary>
    Friend Function ParseCatalog(ByVal json As String,
                           Optional ByVal settings As IEnumerable(Of SettingDisplayItem) = Nothing) As CatalogView
        If String.IsNullOrWhiteSpace(json) Then
            Throw New InvalidDataException("Settings guide JSON content is empty.")
        End If
        Dim document As RuleCatalogDocument
        Dim errors As IReadOnlyList(Of String)
        Dim settingLookup As Dictionary(Of String, SettingDisplayItem)
        Dim rules As List(Of FlatRule)
        Dim categories As List(Of RuleCategory)
        Dim metadata As CatalogMetadata

        Try
            ' A JSON literal null deserializes to Nothing without an exception; ValidateDocument
            ' then reports the missing root object.
            document = JsonSerializer.Deserialize(Of RuleCatalogDocument)(json, JsonOptions)
        Catch ex As JsonException
            Throw New InvalidDataException(
                    "Settings guide JSON is not valid.", ex)
        End Try

        ' All validation messages are collected first and reported together as one bulleted
        ' message, so an editor of the guide sees every problem in a single pass.
        errors = ValidateDocument(document)
        If errors.Count > 0 Then
            Throw New InvalidDataException(
                                          "Settings guide JSON content could not be loaded." &
                                          Environment.NewLine &
                                          "• " & String.Join(Environment.NewLine & "• ", errors))
        End If

        ' The lookup is built only after the document is known to be valid, so bad settings and
        ' bad JSON are reported separately.
        settingLookup = BuildSettingLookup(settings)

        rules = New List(Of FlatRule)
        ' Categories, and the rules within each, are ordered by their numeric order and then by
        ' title ignoring case; the flat list keeps that nested order, so all rules of the first
        ' category come before any rule of the next.
        categories = document.Categories.
            OrderBy(Function(x) x.Order).
            ThenBy(Function(x) x.Title, StringComparer.OrdinalIgnoreCase).
            ToList()

        For Each category As RuleCategory In categories
            Dim orderedRules As List(Of CatalogRule) = category.Rules.
                                    OrderBy(Function(x) x.Order).
                                    ThenBy(Function(x) x.Title, StringComparer.OrdinalIgnoreCase).
                                    ToList()

            For Each rule As CatalogRule In orderedRules
                rules.Add(MapRule(category, rule, settingLookup))
            Next
        Next

        ' Metadata strings can be trimmed without null checks because validation has already
        ' required each of them to be non-blank.
        metadata = New CatalogMetadata With {
            .SchemaVersion = document.Metadata.SchemaVersion,
            .CatalogRevision = document.Metadata.CatalogRevision.Trim(),
            .Title = document.Metadata.Title.Trim(),
            .Summary = document.Metadata.Summary.Trim(),
            .Scope = document.Metadata.Scope.Trim(),
            .ReviewedAgainstAppVersion = document.Metadata.ReviewedAgainstAppVersion.Trim()
        }

        Return New CatalogView With {
            .Metadata = metadata,
            .Rules = rules.AsReadOnly()
        }
    End Function
    ''' <summary>
    ''' Returns every problem found, with messages prefixed by zero-based positions such as
    ''' "Category 1: Rule 0: ", instead of stopping at the first; an empty list means ParseCatalog
    ''' may map the document safely.
    ''' </summary>
    Friend Function ValidateDocument(ByVal document As RuleCatalogDocument) As IReadOnlyList(Of String)
        Dim errors As New List(Of String)()

        ' Without a root nothing else can be checked, so this returns immediately.
        If document Is Nothing Then
            errors.Add("The JSON root object is missing.")
            Return errors.AsReadOnly()
        End If
        ' Missing metadata is reported but checking continues, so category errors still appear in
        ' the same run.
        If document.Metadata Is Nothing Then
            errors.Add("The 'metadata' section is missing.")
        Else
            If document.Metadata.SchemaVersion <> SupportedSchemaVersion Then
                errors.Add(String.Format("Metadata 'schemaVersion' must be {0} for this settings guide editor version.", SupportedSchemaVersion))
            End If

            If String.IsNullOrWhiteSpace(document.Metadata.CatalogRevision) Then
                errors.Add("Metadata 'catalogRevision' is required.")
            End If

            If String.IsNullOrWhiteSpace(document.Metadata.Title) Then
                errors.Add("Metadata 'title' is required.")
            End If

            If String.IsNullOrWhiteSpace(document.Metadata.Summary) Then
                errors.Add("Metadata 'summary' is required.")
            End If

            If String.IsNullOrWhiteSpace(document.Metadata.Scope) Then
                errors.Add("Metadata 'scope' is required.")
            End If

            If String.IsNullOrWhiteSpace(document.Metadata.ReviewedAgainstAppVersion) Then
                errors.Add("Metadata 'reviewedAgainstAppVersion' is required.")
            End If
        End If

        ' No categories means there is nothing more to check, so the method returns with what it
        ' has.
        If document.Categories Is Nothing OrElse document.Categories.Count = 0 Then
            errors.Add("At least one category is required.")
            Return errors.AsReadOnly()
        End If

        ' Category IDs and category orders must be unique across the document; comparisons use the
        ' trimmed ID and ignore case, so " Beams" and "beams" count as duplicates.
        Dim categoryIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim categoryOrders As New HashSet(Of Integer)()
        ' Rule IDs share one set for the whole document, so a rule ID must be unique across all
        ' categories, not just within its own.
        Dim ruleIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For categoryIndex As Integer = 0 To document.Categories.Count - 1
            Dim category = document.Categories(categoryIndex)
            Dim categoryPrefix = String.Format("Category {0}: ", categoryIndex)

            If category Is Nothing Then
                errors.Add(categoryPrefix & "The entry is missing.")
                Continue For
            End If

            If String.IsNullOrWhiteSpace(category.Id) Then
                errors.Add(categoryPrefix & "'id' is required.")
            ElseIf Not categoryIds.Add(category.Id.Trim()) Then
                errors.Add(categoryPrefix & String.Format("Id '{0}' is duplicated.", category.Id.Trim()))
            End If

            ' Order must be positive and unique; a zero or negative order is reported only as out
            ' of range, not also as a duplicate.
            If category.Order <= 0 Then
                errors.Add(categoryPrefix & "'order' must be greater than zero.")
            ElseIf Not categoryOrders.Add(category.Order) Then
                errors.Add(categoryPrefix & String.Format("Category order '{0}' is duplicated.", category.Order))
            End If

            If String.IsNullOrWhiteSpace(category.Title) Then
                errors.Add(categoryPrefix & "'title' is required.")
            End If

            ' A category without rules is reported and its rule checks are skipped.
            If category.Rules Is Nothing OrElse category.Rules.Count = 0 Then
                errors.Add(categoryPrefix & "At least one rule is required in each category.")
                Continue For
            End If

            ' Rule orders are tracked per category, so two categories may each have a rule with
            ' order 1.
            Dim ruleOrders As New HashSet(Of Integer)()
            For ruleIndex As Integer = 0 To category.Rules.Count - 1
                Dim rule As CatalogRule = category.Rules(ruleIndex)
                Dim rulePrefix = categoryPrefix & String.Format("Rule {0}: ", ruleIndex)

                If rule Is Nothing Then
                    errors.Add(rulePrefix & "The entry is missing.")
                    Continue For
                End If

                If String.IsNullOrWhiteSpace(rule.Id) Then
                    errors.Add(rulePrefix & "'id' is required.")
                ElseIf Not ruleIds.Add(rule.Id.Trim()) Then
                    errors.Add(rulePrefix & String.Format("Id '{0}' is duplicated.", rule.Id.Trim()))
                End If

                If rule.Order <= 0 Then
                    errors.Add(rulePrefix & "'order' must be greater than zero.")
                ElseIf Not ruleOrders.Add(rule.Order) Then
                    errors.Add(rulePrefix & String.Format("Rule order '{0}' is duplicated in the same category.", rule.Order))
                End If

                If String.IsNullOrWhiteSpace(rule.RuleType) Then
                    errors.Add(rulePrefix & "Rule 'ruleType' is required.")
                End If

                If String.IsNullOrWhiteSpace(rule.Title) Then
                    errors.Add(rulePrefix & "'title' is required.")
                End If

                If String.IsNullOrWhiteSpace(rule.Behavior) Then
                    errors.Add(rulePrefix & "Rule 'behavior' is required.")
                End If

                If String.IsNullOrWhiteSpace(rule.AppliesWhen) Then
                    errors.Add(rulePrefix & "Rule 'appliesWhen' is required.")
                End If

                ' Defaults and limitations may repeat values, while keywords and setting keys must
                ' not; all four lists must be present, even if empty.
                ValidateStringList(rule.DefaultOrHardcodedValues, rulePrefix & "Default or hardcoded value entry: ", False, errors)
                ValidateStringList(rule.Limitations, rulePrefix & "Limitation entry: ", False, errors)
                ValidateStringList(rule.Keywords, rulePrefix & "Keyword entry: ", True, errors)
                ValidateStringList(rule.SettingKeys, rulePrefix & "Setting key entry: ", True, errors)

                ' Each rule needs at least one source reference, and every reference needs both a
                ' path and a symbol, which MapRule later trims without null checks.
                If rule.SourceReferences Is Nothing OrElse rule.SourceReferences.Count = 0 Then
                    errors.Add(rulePrefix & "At least one source reference is required.")
                Else
                    For referenceIndex As Integer = 0 To rule.SourceReferences.Count - 1
                        Dim reference As SourceReference = rule.SourceReferences(referenceIndex)
                        Dim referencePrefix = rulePrefix & String.Format("Source reference {0}: ", referenceIndex)

                        If reference Is Nothing Then
                            errors.Add(referencePrefix & "The entry is missing.")
                            Continue For
                        End If

                        If String.IsNullOrWhiteSpace(reference.Path) Then
                            errors.Add(referencePrefix & "Source reference 'path' is required.")
                        End If

                        If String.IsNullOrWhiteSpace(reference.Symbol) Then
                            errors.Add(referencePrefix & "Source reference 'symbol' is required.")
                        End If
                    Next
                End If
            Next
        Next

        Return errors.AsReadOnly()
    End Function
#End Region

#Region " Filtering "
    ''' <summary>
    ''' A rule matches when every term of the search text appears in its prebuilt search text,
    ''' ignoring case; a blank search matches every non-null rule.
    ''' </summary>
    Friend Function MatchesSearch(ByVal rule As FlatRule,
                           ByVal searchText As String) As Boolean
        If rule Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(searchText) Then Return True

        ' SearchText is filled by MapRule; a rule built elsewhere without it can match only a
        ' blank search.
        Dim searchableText As String = If(rule.SearchText, "")

        ' Terms are split on runs of whitespace, commas, semicolons, pipes or slashes, so "beam,
        ' load/span" gives the three terms beam, load and span, all of which must be found as
        ' substrings.
        Dim terms = Regex.Split(searchText.Trim(), "[\s,;|/]+")
        Return terms.
                     Where(Function(term) Not String.IsNullOrWhiteSpace(term)).
                     ToList().
                     All(Function(term) searchableText.IndexOf(term, StringComparison.OrdinalIgnoreCase) >= 0)

    End Function
    ''' <summary>
    ''' Returns a new read-only list with the rules that match, in their input order; a null input
    ''' yields an empty list.
    ''' </summary>
    Friend Function FilterRules(ByVal rules As IEnumerable(Of FlatRule),
                                ByVal searchText As String) As IReadOnlyList(Of FlatRule)
        Return If(rules, Enumerable.Empty(Of FlatRule)()).
            Where(Function(x) MatchesSearch(x, searchText)).
            ToList().
            AsReadOnly()
    End Function
#End Region

#Region " Feedback Mail "
    ''' <summary>
    ''' Default To and Cc addresses used when callers omit them; NormalizeAddress still validates
    ''' them each time a draft is built.
    ''' </summary>
    Friend Const DefaultRecipient As String = "support@vendor.example"
    Friend Const DefaultCc As String = "info@vendor.example"

    ''' <summary>
    ''' The body limit applies to the whole mail text and the value limit to each single context or
    ''' setting value, both through Truncate.
    ''' </summary>
    Private Const MaxBodyLength As Integer = 6000
    Private Const MaxValueLength As Integer = 500

    ''' <summary>
    ''' Builds a feedback mail template with blank question sections followed by context lines taken
    ''' from the session, and returns the parts together with a ready mailto link.
    ''' </summary>
    Friend Function BuildReportMail(ByVal session As ProjectSession,
                           Optional ByVal recipient As String = DefaultRecipient,
                           Optional ByVal cc As String = DefaultCc) As MailDraft

        ' A missing session is replaced by a default one, so the mail is still built with whatever
        ' context lines are non-blank.
        Dim current = If(session, New ProjectSession())

        ' A negative member count is rejected, while a missing count simply leaves out that
        ' context line.
        If current.ActiveIFCMemberCount.HasValue AndAlso current.ActiveIFCMemberCount.Value < 0 Then
            Throw New ArgumentOutOfRangeException(
                                                  NameOf(session),
                                                  "Active IFC Member Count cannot be negative.")
        End If

        Dim version As String = BelneRex.ReleaseVersionFormat.ToDisplayVersion(NormalizeSingleLine(current.AppVersion, 100))
        ' The version is added to the subject only when one is known, giving "BelneRex Feedback -
        ' " followed by the version, or the bare title otherwise.
        Dim subject As String = "BelneRex Feedback" & If(String.IsNullOrWhiteSpace(version), "", " - " & version)

        Dim builder As New StringBuilder()
        builder.AppendLine("A BelneRex settings guide issue has been found.")
        builder.AppendLine()

        builder.AppendLine("Please describe the issue clearly.")
        builder.AppendLine()

        builder.AppendLine("What is the issue?")
        builder.AppendLine()

        builder.AppendLine("What should happen instead?")
        builder.AppendLine()

        builder.AppendLine("Context")
        AppendContextLine(builder, "BelneRex version", version)
        AppendContextLine(builder, "Catalog revision", current.CatalogRevision)
        AppendContextLine(builder, "Project", GetProjectFileName(current.ProjectName))
        AppendContextLine(builder, "Tower Combination", current.TowerCombination)

        ' Rule ID and title are joined only when both are non-blank; with only an ID the line
        ' shows just the ID.
        Dim selectedRule As String = String.Join("• ",
                                {
                                NormalizeSingleLine(current.SelectedRuleId, 100),
                                NormalizeSingleLine(current.SelectedRuleTitle, 250)
                                }.
                                Where(Function(x) Not String.IsNullOrWhiteSpace(x)))

        AppendContextLine(builder, "Selected Rule", selectedRule)
        AppendContextLine(builder, "Selected Member", current.SelectedMember)

        If current.ActiveIFCMemberCount.HasValue Then
            AppendContextLine(builder, "Active IFC Member Count",
           current.ActiveIFCMemberCount.Value.ToString(Globalization.CultureInfo.InvariantCulture))
        End If

        AppendContextLine(builder, "Calculation mode", current.CalculationMode)
        AppendContextLine(builder, "Unit system", current.UnitSystem)
        AppendContextLine(builder, "Operating System", current.OperatingSystem)
        AppendContextLine(builder, "Process bitness", current.ProcessBitness)
        AppendContextLine(builder, ".NET CLR", current.ClrVersion)
        AppendContextLine(builder, "Active culture", current.CultureName)

        ' Settings are deduplicated on their normalized name and value pair ignoring case, so the
        ' same value reported twice is listed once, while the same name with different values
        ' keeps both.
        Dim currentSettings As List(Of SettingDisplayItem) = If(current.CurrentSettings, New List(Of SettingDisplayItem)())
        Dim usedSettings = currentSettings.
                    Where(Function(x) x IsNot Nothing AndAlso
                                      Not String.IsNullOrWhiteSpace(x.DisplayName) AndAlso
                                      Not String.IsNullOrWhiteSpace(x.DisplayValue)).
                    GroupBy(Function(x) NormalizeSingleLine(x.DisplayName, 120) & " = " &
                                        NormalizeSingleLine(x.DisplayValue, MaxValueLength),
                            StringComparer.OrdinalIgnoreCase).
                    Select(Function(x) x.First()).
                    ToList()

        ' The heading is written only when at least one setting has both a name and a value.
        If usedSettings.Count > 0 Then
            builder.AppendLine("Currently Used Values")
            For Each setting As SettingDisplayItem In usedSettings
                builder.AppendLine("• " & NormalizeSingleLine(setting.DisplayName, 120) & ": " & NormalizeSingleLine(setting.DisplayValue, MaxValueLength))
            Next
        End If

        builder.AppendLine("Additional notes")

        Dim toAddress As String = NormalizeAddress(recipient)
        Dim ccAddress As String = NormalizeAddress(cc)
        ' Trailing blank lines are removed before the length limit is applied, so the limit counts
        ' only real content.
        Dim body As String = Truncate(builder.ToString().TrimEnd(), MaxBodyLength)

        ' Both addresses are validated before the draft is returned, so an invalid recipient or Cc
        ' raises ArgumentException instead of producing a draft.
        Return New MailDraft With {
            .Recipient = toAddress,
            .Cc = ccAddress,
            .Subject = subject,
            .Body = body,
            .MailtoUri = BuildMailtoUri(toAddress, ccAddress, subject, body)
        }
    End Function
#End Region

#Region " Entry Mapping "
    ''' <summary>
    ''' Copies one validated rule into a display entry with trimmed fields, bulleted display texts
    ''' and the joined current setting values, then builds its search text from the finished entry.
    ''' </summary>
    Private Function MapRule(ByVal category As RuleCategory,
                            ByVal rule As CatalogRule,
                            ByVal settingLookup As Dictionary(Of String, SettingDisplayItem)) As FlatRule

        ' Each list can be trimmed element by element because validation rejected null lists and
        ' blank entries.
        Dim defaults = rule.DefaultOrHardcodedValues.
                Select(Function(x) x.Trim()).
                ToList()
        Dim limitations = rule.Limitations.
                Select(Function(x) x.Trim()).
                ToList()
        Dim keywords = rule.Keywords.
                Select(Function(x) x.Trim()).
                ToList()
        Dim settingKeys = rule.SettingKeys.
                Select(Function(x) x.Trim()).
                ToList()
        ' New reference objects are created so the trimmed values do not alter the deserialized
        ' document.
        Dim references = rule.SourceReferences.
                Select(Function(x) New SourceReference With {
                    .Path = x.Path.Trim(),
                    .Symbol = x.Symbol.Trim()
                }).
                ToList()

        Dim entry = New FlatRule With {
            .Id = rule.Id.Trim(),
            .CategoryId = category.Id.Trim(),
            .Category = category.Title.Trim(),
            .CategoryOrder = category.Order,
            .RuleOrder = rule.Order,
            .RuleType = rule.RuleType.Trim(),
            .Title = rule.Title.Trim(),
            .Behavior = rule.Behavior.Trim(),
            .AppliesWhen = rule.AppliesWhen.Trim(),
            .DefaultOrHardcodedValuesDisplay = FormatList(defaults, "No default/hardcoded values"),
            .CurrentValuesDisplay = FormatCurrentValues(settingKeys, settingLookup),
            .LimitationsDisplay = FormatList(limitations, "No limitations listed"),
            .DefaultOrHardcodedValues = defaults.AsReadOnly(),
            .Limitations = limitations.AsReadOnly(),
            .Keywords = keywords.AsReadOnly(),
            .SettingKeys = settingKeys.AsReadOnly(),
            .SourceReferences = references.AsReadOnly()
        }

        ' Search text must be built last, because it reads the display strings set just above.
        entry.SearchText = BuildSearchText(entry)

        Return entry
    End Function
#End Region

#Region " Settings Mapping "
    ''' <summary>
    ''' Keys settings by trimmed key ignoring case, matching how MapRule trims rule setting keys; a
    ''' null sequence gives an empty lookup, while null items, blank keys or duplicates throw
    ''' ArgumentException.
    ''' </summary>
    Private Function BuildSettingLookup(ByVal settings As IEnumerable(Of SettingDisplayItem)) As Dictionary(Of String, SettingDisplayItem)
        Dim lookup = New Dictionary(Of String, SettingDisplayItem)(StringComparer.OrdinalIgnoreCase)

        For Each setting As SettingDisplayItem In (If(settings, Enumerable.Empty(Of SettingDisplayItem)()))
            If setting Is Nothing Then
                Throw New ArgumentException("Setting catalog cannot contain empty entries.",
                                            NameOf(settings))
            End If
            If String.IsNullOrWhiteSpace(setting.Key) Then
                Throw New ArgumentException("Setting catalog contains an entry with an empty key.",
                                            NameOf(settings))
            End If
            Dim key As String = setting.Key.Trim()
            If lookup.ContainsKey(key) Then
                Throw New ArgumentException(
                                            String.Format("Setting catalog contains duplicate key '{0}'.", key),
                                            NameOf(settings))
            End If
            lookup.Add(key, setting)
        Next

        Return lookup
    End Function
    ''' <summary>
    ''' Lists, for each setting key of a rule, the matching setting's name and value; keys absent
    ''' from the lookup are skipped, and two fallback texts tell apart a rule with no keys from one
    ''' whose keys matched nothing.
    ''' </summary>
    Private Function FormatCurrentValues(ByVal keys As IEnumerable(Of String),
                            ByVal settingLookup As Dictionary(Of String, SettingDisplayItem)) As String

        Dim keyList = If(keys, Enumerable.Empty(Of String)()).ToList()

        If keyList.Count = 0 Then
            Return "No current values"
        End If

        Dim lines As New List(Of String)()
        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each key As String In keyList
            Dim setting As SettingDisplayItem = Nothing

            ' Blank names or values are replaced with placeholders so a matched setting still
            ' produces a visible line.
            If settingLookup.TryGetValue(key, setting) Then
                Dim name As String = If(String.IsNullOrWhiteSpace(setting.DisplayName),
                                  "Unnamed setting",
                                  setting.DisplayName)
                Dim value As String = If(String.IsNullOrWhiteSpace(setting.DisplayValue),
                                  "No value",
                                  setting.DisplayValue)

                Dim pair As String = NormalizeSingleLine(name, 120) & " = " & NormalizeSingleLine(value, MaxValueLength)

                ' Two keys that resolve to the same normalized name and value pair produce one
                ' line, not two.
                If seen.Add(pair) Then
                    lines.Add("• " & NormalizeSingleLine(name, 120) & ": " & NormalizeSingleLine(value, MaxValueLength))
                End If
            End If
        Next

        If lines.Count = 0 Then
            Return "No current values were matching"
        End If

        Return String.Join(Environment.NewLine, lines)
    End Function
    ''' <summary>
    ''' Bullets the non-blank items, trimmed and deduplicated ignoring case while keeping first-seen
    ''' order, or returns the given empty text when nothing remains.
    ''' </summary>
    Private Function FormatList(ByVal items As IEnumerable(Of String),
                            ByVal emptyText As String) As String

        Dim source As IEnumerable(Of String) = items
        If items Is Nothing Then
            source = Enumerable.Empty(Of String)()
        End If

        Dim cleaned = source.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).
                  Select(Function(x) x.Trim()).
                  Distinct(StringComparer.OrdinalIgnoreCase).
                  ToList()

        If cleaned.Count = 0 Then
            Return emptyText
        End If

        Return String.Join(Environment.NewLine,
                           cleaned.Select(Function(x) "• " & x))
    End Function
    ''' <summary>
    ''' Joins identifying and display fields, keywords and setting keys into one newline-separated
    ''' text so MatchesSearch can test each term with a single substring search; blank parts are
    ''' dropped.
    ''' </summary>
    Private Function BuildSearchText(ByVal entry As FlatRule) As String
        Dim parts As New List(Of String)() From {
            entry.Id,
            entry.CategoryId,
            entry.Category,
            entry.RuleType,
            entry.Title,
            entry.Behavior,
            entry.AppliesWhen,
            entry.DefaultOrHardcodedValuesDisplay,
            entry.CurrentValuesDisplay,
            entry.LimitationsDisplay
        }
        parts.AddRange(If(entry.Keywords, Enumerable.Empty(Of String)()))
        parts.AddRange(If(entry.SettingKeys, Enumerable.Empty(Of String)()))

        Return String.Join(Environment.NewLine,
                           parts.
                                Where(Function(x) Not String.IsNullOrWhiteSpace(x)))
    End Function
#End Region

#Region " Feedback Mail Helper "
    ''' <summary>
    ''' Returns only the last path segment; forward slashes are converted first, so on Windows
    ''' "C:/work/site.prj" gives "site.prj".
    ''' </summary>
    Private Function GetProjectFileName(ByVal projectName As String) As String
        If String.IsNullOrWhiteSpace(projectName) Then
            Return ""
        End If

        Return NormalizeSingleLine(Path.GetFileName(projectName.Trim().Replace("/"c, Path.DirectorySeparatorChar)), MaxValueLength)
    End Function
    ''' <summary>
    ''' Adds one error per blank entry and, when requested, per repeated trimmed value ignoring
    ''' case, using zero-based entry positions; a null list adds a single error instead.
    ''' </summary>
    Private Sub ValidateStringList(ByVal values As IEnumerable(Of String),
                       ByVal prefix As String,
                       ByVal checkDuplicates As Boolean,
                       ByVal errors As List(Of String))
        If values Is Nothing Then
            errors.Add(prefix & "The entry is missing.")
            Return
        End If

        Dim seen As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim index As Integer = 0

        For Each value As String In values
            If String.IsNullOrWhiteSpace(value) Then
                errors.Add(prefix & String.Format("Entry {0} cannot be empty.", index))
            ElseIf checkDuplicates AndAlso Not seen.Add(value.Trim()) Then
                errors.Add(prefix & String.Format("Entry {0} duplicates '{1}'.",
                              index, value.Trim()))
            End If
            index += 1
        Next
    End Sub
    ''' <summary>
    ''' Writes "label: value" only when the normalized value is non-blank, so absent context simply
    ''' leaves out its line.
    ''' </summary>
    Private Sub AppendContextLine(ByVal builder As StringBuilder,
                       ByVal label As String,
                       ByVal value As String)
        Dim normalized As String = NormalizeSingleLine(value, MaxValueLength)

        If String.IsNullOrWhiteSpace(normalized) Then
            Return
        End If

        builder.AppendLine(NormalizeSingleLine(label, 120) & ": " & normalized)
    End Sub
    ''' <summary>
    ''' Collapses line breaks and every run of whitespace, commas, semicolons, pipes or slashes into
    ''' " | ", trims the result and shortens it to maxLength; blank input gives an empty string.
    ''' </summary>
    Private Function NormalizeSingleLine(ByVal text As String,
                            ByVal maxLength As Integer) As String
        If String.IsNullOrWhiteSpace(text) Then
            Return ""
        End If

        Return Truncate(Regex.
                 Replace(text.
                 Replace(ControlChars.CrLf, " | ").
                 Replace(vbLf, " | ").
                 Replace(vbCr, " | "),
                 "[\s,;|/]+",
                 " | ").
            Trim(),
                 maxLength)
    End Function
    ''' <summary>
    ''' Returns the text unchanged when it fits or maxLength is zero or negative; otherwise it keeps
    ''' maxLength minus 15 characters and appends " [truncated]", so with a limit of 500 a
    ''' 600-character value becomes at most 497 characters.
    ''' </summary>
    Private Function Truncate(ByVal text As String,
                            ByVal maxLength As Integer) As String
        Dim value = If(text, "")

        If maxLength <= 0 OrElse value.Length <= maxLength Then
            Return value
        End If

        ' Math.Max keeps the cut at zero for limits under 15, in which case only the marker text
        ' remains.
        Return value.
                         Substring(0, Math.Max(0, maxLength - 15)).
                         TrimEnd() &
                    " [truncated]"
    End Function
    ''' <summary>
    ''' Parses the address with MailAddress and returns only its address part, so a form with a
    ''' display name is reduced to the bare address; blank or unparsable input throws
    ''' ArgumentException.
    ''' </summary>
    Private Function NormalizeAddress(ByVal address As String) As String
        If String.IsNullOrWhiteSpace(address) Then
            Throw New ArgumentException("Recipient address cannot be empty.",
                                        NameOf(address))
        End If

        Try
            Dim mailAddress = New MailAddress(address.Trim())
            Return mailAddress.Address
        Catch ex As FormatException
            Throw New ArgumentException(
                "Recipient address is not valid.",
                NameOf(address),
                ex)
        End Try
    End Function
    ''' <summary>
    ''' Builds the mailto link with the address in the path and the Cc, subject and body
    ''' percent-encoded as query values, so spaces and line breaks travel as escape sequences.
    ''' </summary>
    Private Function BuildMailtoUri(ByVal address As String,
                            ByVal cc As String,
                            ByVal subject As String,
                            ByVal body As String) As String
        Return "mailto:" & address &
               "?cc=" & Uri.EscapeDataString(If(cc, "")) &
               "&subject=" & Uri.EscapeDataString(If(subject, "")) &
               "&body=" & Uri.EscapeDataString(If(body, ""))
    End Function
#End Region

End Module
End Namespace
