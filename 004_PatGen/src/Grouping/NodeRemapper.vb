' Renumbers node IDs so that the IDs in use become 1, 2, 3 and so on, and rewrites node references
' in semicolon-separated member and panel lines. BuildFromNodes collects the used IDs from node
' names and from panel token 6, then produces a NodeRenumbering that maps each old ID to its new
' one. RemapAllRows then applies that map in place to the member and panel line lists. Every
' reference goes through TryParseNodeReference, so text that does not parse as an ordinary node
' name is never counted or rewritten.
Option Explicit On
Option Infer On
Option Strict On

Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports AlreTor

Namespace Grouping
''' <summary>
''' Pure helpers for renumbering Pat node IDs and rewriting
''' node references inside member and panel lines.
''' </summary>
Friend NotInheritable Class NodeRemapper
    ''' <summary>
    ''' The private constructor keeps the class static-only.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Build a node-ID renumber pass directly from live nodes.
    ''' </summary>
    Friend Shared Function BuildFromNodes(nodes As IEnumerable(Of Pat_Node),
                                          panels As IEnumerable(Of String)) As NodeRenumbering

        ' Only framework nodes contribute names. A Nothing node collection is treated as empty.
        Return BuildFromNodes(If(nodes, Enumerable.Empty(Of Pat_Node)()) _
                                .Where(Function(n) n IsNot Nothing AndAlso n.FrameWorkNode) _
                                .Select(Function(n) n.Name),
                              panels)
    End Function

    ''' <summary>
    ''' Build a node-ID renumber pass from raw node-name strings.
    ''' The used node IDs are sorted ascending and numbered from 1.
    ''' </summary>
    Friend Shared Function BuildFromNodes(nodeNames As IEnumerable(Of String),
                                          panels As IEnumerable(Of String)) As NodeRenumbering

        ' The set removes duplicates, so an ID used in many places is numbered once.
        Dim usedNodeIds = New HashSet(Of Integer)()

        If nodeNames IsNot Nothing Then
            For Each nodeName As String In nodeNames
                CollectNodeId(nodeName, usedNodeIds)
            Next
        End If

        If panels IsNot Nothing Then
            For Each panelLine As String In panels
                If String.IsNullOrWhiteSpace(panelLine) Then Continue For

                ' Panel lines with seven or fewer fields have no token 6 and are skipped.
                Dim panelToks = panelLine.Split(";"c)
                If panelToks.Length <= 6 Then Continue For

                ' Token 6 holds a comma-separated list of node names. Each entry is parsed on its
                ' own, and entries that fail to parse are ignored.
                Dim nodeNameToks = panelToks(6) _
                                    .Split(","c)

                For Each nodeNameTok As String In nodeNameToks
                    CollectNodeId(nodeNameTok, usedNodeIds)
                Next
            Next
        End If

        ' New IDs follow the sorted order of the old ones. For example, used IDs {3, 7, 12} map
        ' 3→1, 7→2 and 12→3.
        Dim orderedNodeIds = usedNodeIds.OrderBy(Function(nid) nid).ToList()
        Dim nodeMap As New Dictionary(Of Integer, Integer)()
        For index As Integer = 0 To orderedNodeIds.Count - 1
            nodeMap(orderedNodeIds(index)) = index + 1
        Next

        ' The next free ID is one past the count, so the example above gives 4. Empty input gives
        ' an empty map and 1.
        Return New NodeRenumbering(nodeMap, orderedNodeIds.Count + 1)
    End Function

    ''' <summary>
    ''' Rewrite node references inside member and panel lines.
    ''' </summary>
    Friend Shared Function RemapAllRows(memberLines As IList(Of String),
                                        panelLines As IList(Of String),
                                        renumber As NodeRenumbering) As Boolean

        ' When the map changes no ID, the lines are left untouched and False is returned.
        If renumber Is Nothing OrElse Not renumber.HasChanges Then
            Return False
        End If

        Dim changed = UpdateMemberLines(memberLines, renumber.NodeMap)
        ' Panel lines are updated even when the member lines already changed. The result is True
        ' if either list changed.
        If UpdatePanelLines(panelLines, renumber.NodeMap) Then changed = True
        Return changed
    End Function

    ''' <summary>
    ''' Rewrite one node reference when it parses as an ordinary node name.
    ''' The number is replaced from the map and the suffix is kept.
    ''' References that do not parse are left unchanged.
    ''' </summary>
    Friend Shared Function RemapName(nodeRef As String,
                                     nodeMap As IDictionary(Of Integer, Integer)) As String

        Dim nodeNumber As Integer
        Dim nodeSuffix = ActiveNodeSuffix()
        Dim isStartNode As Boolean
        If Not TryParseNodeReference(nodeRef, nodeNumber, nodeSuffix, isStartNode) Then
            Return nodeRef
        End If

        ' Unmapped numbers and numbers that map to themselves return the original text exactly,
        ' without trimming.
        If nodeMap Is Nothing OrElse
           Not nodeMap.ContainsKey(nodeNumber) OrElse
           nodeMap(nodeNumber) = nodeNumber Then

            Return nodeRef
        End If

        ' The rebuilt name keeps the suffix exactly as it was written in the reference.
        Return If(isStartNode, ActiveNodePrefix, ActiveNodeSuffix) & nodeMap(nodeNumber).ToString() & nodeSuffix
    End Function

    ''' <summary>
    ''' Rewrite node references inside a comma-separated node reference string.
    ''' </summary>
    Friend Shared Function RemapCommaList(nodeRefs As String,
                                          nodeMap As IDictionary(Of Integer, Integer)) As String

        ' Blank or Nothing input is returned as it is.
        If String.IsNullOrWhiteSpace(nodeRefs) Then Return nodeRefs

        Dim toks = nodeRefs.Split(","c)
        For index As Integer = 0 To toks.Length - 1
            toks(index) = RemapName(toks(index).Trim(), nodeMap)
        Next

        ' Any list that is not blank is joined again with ActiveCommaWithSpace, so its spacing can
        ' change even when no number changes.
        Return String.Join(ActiveCommaWithSpace, toks)
    End Function

    Private Shared Sub CollectNodeId(nodeRef As String, usedNodeIds As HashSet(Of Integer))
        Dim nodeNumber As Integer
        Dim nodeSuffix = ActiveNodeSuffix()
        Dim isStartNode As Boolean
        If Not TryParseNodeReference(nodeRef, nodeNumber, nodeSuffix, isStartNode) Then
            Return
        End If

        usedNodeIds.Add(nodeNumber)
    End Sub

    Private Shared Function UpdateMemberLines(lines As IList(Of String),
                                              nodeMap As IDictionary(Of Integer, Integer)) As Boolean

        If lines Is Nothing Then Return False

        Dim changed As Boolean = False
        ' Tokens 1, 2, 7 and 8 each hold a single reference. Tokens 6 and 9 hold comma lists.
        Dim nodeRefTokenIndices() As Integer = {1, 2, 7, 8}
        For lineIndex As Integer = 0 To lines.Count - 1
            Dim memToks = lines(lineIndex).Split(";"c)
            Dim updatedLine As String

            For Each tokenIndex As Integer In nodeRefTokenIndices
                ' On short lines, positions that do not exist are skipped.
                If tokenIndex >= memToks.Length Then Continue For
                memToks(tokenIndex) = RemapName(memToks(tokenIndex), nodeMap)
            Next

            If memToks.Length > 6 Then
                memToks(6) = RemapCommaList(memToks(6), nodeMap)
            End If
            If memToks.Length > 9 Then
                memToks(9) = RemapCommaList(memToks(9), nodeMap)
            End If

            updatedLine = String.Join(ActiveSemiColon, memToks)
            ' A line is written back and counted as changed only when its new text differs
            ' ordinally from the old text.
            If Not String.Equals(lines(lineIndex), updatedLine, StringComparison.Ordinal) Then
                lines(lineIndex) = updatedLine
                changed = True
            End If
        Next

        Return changed
    End Function

    Private Shared Function UpdatePanelLines(lines As IList(Of String),
                                             nodeMap As IDictionary(Of Integer, Integer)) As Boolean

        If lines Is Nothing Then Return False

        Dim changed As Boolean = False
        ' Panel references are rewritten only at tokens 2, 3, 11 and 12.
        Dim nodeRefTokenIndices() As Integer = {2, 3, 11, 12}
        For lineIndex As Integer = 0 To lines.Count - 1
            Dim panelToks = lines(lineIndex).Split(";"c)
            Dim updatedLine As String

            For Each tokenIndex As Integer In nodeRefTokenIndices
                If tokenIndex >= panelToks.Length Then Continue For
                panelToks(tokenIndex) = RemapName(panelToks(tokenIndex), nodeMap)
            Next

            updatedLine = String.Join(ActiveSemiColon, panelToks)
            If Not String.Equals(lines(lineIndex), updatedLine, StringComparison.Ordinal) Then
                lines(lineIndex) = updatedLine
                changed = True
            End If
        Next

        Return changed
    End Function

    Private Shared Function TryParseNodeReference(nodeRef As String,
                                                  ByRef nodeNumber As Integer,
                                                  ByRef nodeSuffix As String,
                                                  ByRef isStartNode As Boolean) As Boolean

        ' The outputs are reset first so that a failed parse leaves known defaults.
        nodeNumber = 0
        nodeSuffix = ActiveNodeSuffix()
        isStartNode = False

        If String.IsNullOrWhiteSpace(nodeRef) Then Return False

        Dim trimmedNodeRef = nodeRef.Trim()
        Dim canonicalNodeRef As String
        ' Text after the prefix is upper-cased before parsing, so references in either case parse
        ' the same way.
        If trimmedNodeRef.StartsWith(ActiveNodePrefix, StringComparison.Ordinal) Then
            canonicalNodeRef = ActiveNodePrefix & trimmedNodeRef.Substring(1).ToUpperInvariant()
        Else
            canonicalNodeRef = trimmedNodeRef.ToUpperInvariant()
        End If

        Dim parsedSuffix As String = ActiveNodeSuffix()
        If Not Pat_Node.TryParseOrdinaryName(canonicalNodeRef,
                                             nodeNumber,
                                             parsedSuffix,
                                             isStartNode) Then
            Return False
        End If

        ' A reference is rejected unless formatting the parsed parts gives the same text, ignoring
        ' case. Only names that round-trip are treated as node references.
        If Not String.Equals(Pat_Node.FormatOrdinaryName(nodeNumber, parsedSuffix, isStartNode),
                            trimmedNodeRef,
                            StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        ' The suffix is cut from the trimmed original instead of the parsed copy, so its original
        ' casing is kept when the name is rebuilt.
        nodeSuffix = trimmedNodeRef.Substring(trimmedNodeRef.Length - parsedSuffix.Length)
        Return True
    End Function
End Class
End Namespace
