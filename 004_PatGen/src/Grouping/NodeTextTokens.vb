Imports AlreTor

Namespace Grouping
''' <summary>
''' Parts of node names and row separators that NodeRemapper and MemberDivisionRecord write: a
''' renamed node keeps its ghost mark (Pat_Node's ghost prefix) or starts with nothing.
''' </summary>
Friend Module NodeTextTokens
    Friend ReadOnly Property ActiveNodePrefix As String = Nodes.GhostPrefix

    Friend Function ActiveNodeSuffix() As String
        Return SpecializedPanels.NotAvailable
    End Function

    Friend Const ActiveCommaWithSpace As String = ", "
    Friend Const ActiveSemiColon As String = ";"
End Module
End Namespace
