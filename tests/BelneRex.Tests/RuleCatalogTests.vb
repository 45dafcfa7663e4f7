Imports System.IO
Imports MemberTopology
Imports RuleCatalog

' The rule catalog embedded in BelneRex, its checks and its search, and the feedback mail draft.
Public Class RuleCatalogTests
    Private Shared ReadOnly ProgramAssembly As Reflection.Assembly = GetType(MirilioModelInputStorage).Assembly

    <Fact>
    Public Sub EmbeddedCatalogLoadsInOrderAndIsSearched()
        Dim view = RuleReportBuilder.LoadFromAssembly(ProgramAssembly, "ifc-detailing-rules.json")

        Assert.Equal(1, view.Metadata.SchemaVersion)
        Assert.Equal(3, view.Rules.Count)
        Dim found = RuleReportBuilder.FilterRules(view.Rules, "merge, collinear")
        Assert.Single(found)
        ' The texts say what ConnectionBuilder does: Divide splits at the center, Merge takes exactly two.
        Assert.Single(RuleReportBuilder.FilterRules(view.Rules, "divide, center"))
        Assert.Single(RuleReportBuilder.FilterRules(view.Rules, "merge, exactly two"))
        Assert.Equal(view.Rules.Count, RuleReportBuilder.FilterRules(view.Rules, "  ").Count)
    End Sub

    <Fact>
    Public Sub UnknownResourceAndDuplicateRuleIdsAreRejected()
        Assert.Throws(Of FileNotFoundException)(Sub() RuleReportBuilder.LoadFromAssembly(ProgramAssembly, "no-such-rules.json"))

        Dim json = "{""metadata"":{""schemaVersion"":1,""catalogRevision"":""1"",""title"":""t"",""summary"":""s"",""scope"":""s"",""reviewedAgainstAppVersion"":""1""}," &
                   """categories"":[{""id"":""c"",""order"":1,""title"":""C"",""rules"":[" & RuleJson("r", 1) & "," & RuleJson("R", 2) & "]}]}"
        Dim ex = Assert.Throws(Of InvalidDataException)(Sub() RuleReportBuilder.ParseCatalog(json))
        Assert.Contains("Id 'R' is duplicated", ex.Message)

        Assert.Throws(Of InvalidDataException)(Sub() RuleReportBuilder.ParseCatalog(json.Replace("""schemaVersion"":1", """schemaVersion"":2").Replace("""R""", """r2""")))
    End Sub

    Private Shared Function RuleJson(id As String, order As Integer) As String
        Return "{""id"":""" & id & """,""order"":" & order & ",""ruleType"":""Operation"",""title"":""T"",""behavior"":""B"",""appliesWhen"":""A""," &
               """sourceReferences"":[{""path"":""p"",""symbol"":""s""}]}"
    End Function

    <Fact>
    Public Sub FeedbackMailCarriesDisplayVersionAndProject()
        Dim draft = RuleReportBuilder.BuildReportMail(New ProjectSession With {.AppVersion = "1.6.4.0", .ProjectName = "Tower.xlsm", .SelectedRuleId = "topology-merge"})

        Assert.Contains("1.6.4", draft.Subject)
        Assert.DoesNotContain("1.6.4.0", draft.Subject)
        Assert.Contains("Project: Tower.xlsm", draft.Body)
        Assert.StartsWith("mailto:" & RuleReportBuilder.DefaultRecipient, draft.MailtoUri)
    End Sub

    <Fact>
    Public Sub NegativeMemberCountIsRefused()
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() RuleReportBuilder.BuildReportMail(New ProjectSession With {.ActiveIFCMemberCount = -1}))
    End Sub
End Class
