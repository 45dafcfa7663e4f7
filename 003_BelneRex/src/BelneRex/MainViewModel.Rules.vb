Namespace BelneRex
''' <summary>
''' The rule-catalog members the IFC viewer calls on the view model.
''' </summary>
Partial Public Class MainViewModel

    ''' <summary>Before the detailing-rules window shows: the catalog is (re)loaded.</summary>
    Friend Sub PrepareDetailingRules()
        LoadRuleCatalog()
    End Sub

    ''' <summary>After the Mirilio settings were saved while the rules window is open: reload the catalog.</summary>
    Friend Sub RefreshDetailingRules()
        LoadRuleCatalog()
    End Sub

    ''' <summary>The rules window closed: its search is cleared for the next opening.</summary>
    Friend Sub OnDetailingRulesClosed()
        IFCDetailingRulesSearchText = String.Empty
    End Sub

    ''' <summary>The selected member changed while the rules window is shown: the rule list is re-filtered.</summary>
    Friend Sub RefreshIFCDetailingRuleViolations()
        IFCDetailingRulesView?.Refresh()
    End Sub
End Class
End Namespace
