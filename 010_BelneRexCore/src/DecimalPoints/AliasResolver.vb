' Replaces the endpoint names of consumer-context nodes that point at ghost nodes with generated
' tokens, each tied to an Alias built from matching non-ghost nodes found in connected contexts.
' Nodes with a ghost endpoint that has no such match are recorded as promotions instead.
' ResolveAliases must run first: it backs up every endpoint it overwrites and registers each token
' in the context's NodeDictionary, and RestoreEndpoints undoes both. ExpandToken and
' ExpandNodeNames later turn token-bearing names back into full names, using aliases, CreateToken
' tokens or recorded prefixes. The shared helpers classify name endings and combine them as
' toggled flags.
Imports AlreTor

Namespace DecimalPoints
Friend NotInheritable Class AliasResolver
    Private Const GhostAliasMarker As String = "[[GHOST_ALIAS:"
    ''' <summary>
    ''' Sorted by Order once in the constructor, so resolution, expansion and geometry lookups all
    ''' visit contexts in that order.
    ''' </summary>
    Private ReadOnly _contexts As List(Of ContextItem)
    Private ReadOnly _aliases As List(Of [Alias])
    Private ReadOnly _promotions As List(Of PromotionEntry)
    ''' <summary>
    ''' Holds the same nodes as _promotions, so IsPromoted can answer with a set lookup.
    ''' </summary>
    Private ReadOnly _promotedNodes As HashSet(Of Pat_Node)
    ''' <summary>
    ''' Prefixes passed to CreateToken that begin with the GetText7 string; ExpandToken tries them
    ''' longest first.
    ''' </summary>
    Private ReadOnly _aliasPrefixes As HashSet(Of String)
    ''' <summary>
    ''' Maps each CreateToken token to its prefix and suffix so ExpandToken can rebuild the name.
    ''' </summary>
    Private ReadOnly _tokens As Dictionary(Of String, Tuple(Of String, String))
    ''' <summary>
    ''' One entry per overwritten endpoint: the node, True for StartName or False for EndName, and
    ''' the original name.
    ''' </summary>
    Private ReadOnly _endpointBackups As List(Of Tuple(Of Pat_Node, Boolean, String))
    ''' <summary>
    ''' Numbers alias tokens and CreateToken tokens alike, so the two kinds never share a number
    ''' within a run; only ResolveAliases resets it.
    ''' </summary>
    Private _tokenCounter As Integer

    ''' <summary>
    ''' Returns the internal list itself, so its contents change whenever ResolveAliases runs.
    ''' </summary>
    Public ReadOnly Property Aliases As IReadOnlyList(Of [Alias])
        Get
            Return _aliases
        End Get
    End Property

    Public ReadOnly Property Promotions As IReadOnlyList(Of PromotionEntry)
        Get
            Return _promotions
        End Get
    End Property

    Public Sub New(contexts As IEnumerable(Of ContextItem))
        _aliases = New List(Of [Alias])()
        _promotions = New List(Of PromotionEntry)()
        _promotedNodes = New HashSet(Of Pat_Node)()
        _aliasPrefixes = New HashSet(Of String)(StringComparer.Ordinal)
        _tokens = New Dictionary(Of String, Tuple(Of String, String))(StringComparer.Ordinal)
        _endpointBackups = New List(Of Tuple(Of Pat_Node, Boolean, String))()
        ' A Nothing argument gives an empty context list rather than an error.
        _contexts = If(contexts, Enumerable.Empty(Of ContextItem)()).OrderBy(Function(x) x.Order).ToList()
    End Sub

    ''' <summary>
    ''' Each run starts from a clean state and numbers tokens from 1 again. The old token keys are
    ''' safe to reuse because RestoreEndpoints has already removed them from every NodeDictionary.
    ''' </summary>
    Public Sub ResolveAliases()
        RestoreEndpoints()
        _aliases.Clear()
        _promotions.Clear()
        _promotedNodes.Clear()
        _aliasPrefixes.Clear()
        _tokens.Clear()
        _tokenCounter = 0
        Try
            For Each context As ContextItem In _contexts
                If Not context.IsConsumer() Then
                    Continue For
                End If
                ' Only nodes from ConsumerStartIndex onward are rewritten; earlier nodes are left
                ' alone.
                For index As Integer = context.ConsumerStartIndex To context.BasicNodes.Count - 1
                    Dim pat_Node As Pat_Node = context.BasicNodes(index)
                    ' Skips nulls, framework nodes, ghost nodes and nodes that already have a full
                    ' name, since only unnamed nodes need an alias.
                    If pat_Node Is Nothing OrElse pat_Node.FrameWorkNode OrElse IsGhostNode(context, pat_Node) OrElse Not String.IsNullOrWhiteSpace(pat_Node.FullPLSName) Then
                        Continue For
                    End If
                    ' Gives zero, one or two distinct ghost nodes, found by looking up the node's
                    ' start and end names.
                    Dim list As List(Of Pat_Node) = GetGhostEndpoints(context, pat_Node)
                    If list.Count = 0 Then
                        Continue For
                    End If
                    Dim list2 As New List(Of [Alias])()
                    Dim flag As Boolean = False
                    ' If any ghost endpoint has no candidate, the whole node is promoted and none
                    ' of its endpoints are rewritten. An alias already built for its other
                    ' endpoint is discarded, though its token number stays used.
                    For Each item As Pat_Node In list
                        Dim aliasItem As [Alias] = FindOrCreateAlias(context, item)
                        If aliasItem Is Nothing Then
                            flag = True
                            Exit For
                        End If
                        If Not list2.Contains(aliasItem) Then
                            list2.Add(aliasItem)
                        End If
                    Next
                    If flag Then
                        _promotions.Add(New PromotionEntry(context, pat_Node))
                        _promotedNodes.Add(pat_Node)
                        Continue For
                    End If
                    For Each aliasItem As [Alias] In list2
                        If Not _aliases.Contains(aliasItem) Then
                            _aliases.Add(aliasItem)
                        End If
                        ' The token is registered as its own key; RestoreEndpoints later removes
                        ' every key that starts with the token prefix.
                        context.NodeDictionary(aliasItem.Token) = aliasItem.Token
                        ' A ghost name may match the start, the end or both; each overwritten side
                        ' gets its own backup so RestoreEndpoints can put it back.
                        If String.Equals(pat_Node.StartName, aliasItem.GhostNode.Name, StringComparison.Ordinal) Then
                            _endpointBackups.Add(Tuple.Create(pat_Node, True, pat_Node.StartName))
                            pat_Node.StartName = aliasItem.Token & Resources.StringTable.GetText2()
                        End If
                        If String.Equals(pat_Node.EndName, aliasItem.GhostNode.Name, StringComparison.Ordinal) Then
                            _endpointBackups.Add(Tuple.Create(pat_Node, False, pat_Node.EndName))
                            pat_Node.EndName = aliasItem.Token & Resources.StringTable.GetText2()
                        End If
                    Next
                Next
            Next
        Catch
            RestoreEndpoints()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' A blank prefix or name returns the prefix unchanged and creates no token. Otherwise the
    ''' suffix is what follows the prefix when the name starts with it, or else the name's
    ''' recognised ending. The token is the GetText8 string, then the counter, then the GetText9
    ''' string; for example, the third token of a run carries the number 3.
    ''' </summary>
    Public Function CreateToken(prefix As String, name As String) As String
        If String.IsNullOrWhiteSpace(prefix) OrElse String.IsNullOrWhiteSpace(name) Then
            Return prefix
        End If
        If prefix.StartsWith(Resources.StringTable.GetText7(), StringComparison.Ordinal) Then
            _aliasPrefixes.Add(prefix)
        End If
        Dim text As String = If(name.StartsWith(prefix, StringComparison.Ordinal), name.Substring(prefix.Length), GetSuffixOrDefault(name))
        If String.IsNullOrWhiteSpace(text) Then
            text = Resources.StringTable.GetText2()
        End If
        _tokenCounter += 1
        Dim text2 As String = Resources.StringTable.GetText8() & _tokenCounter & Resources.StringTable.GetText9()
        _tokens(text2) = Tuple.Create(prefix, text)
        Return text2
    End Function

    Public Function IsPromoted(node As Pat_Node) As Boolean
        Return node IsNot Nothing AndAlso _promotedNodes.Contains(node)
    End Function

    ''' <summary>
    ''' Tries three sources in a fixed order and returns on the first hit. If an alias token appears
    ''' anywhere in the text, the whole text becomes the alias's full name and anything around the
    ''' token is dropped. Next comes a CreateToken token, whose stored prefix is joined to the
    ''' stored suffix resolved against whatever follows the token. Last comes a recorded prefix.
    ''' </summary>
    Public Function ExpandToken(text As String) As String
        If String.IsNullOrWhiteSpace(text) Then
            Return text
        End If
        For Each item As [Alias] In _aliases
            If text.Contains(item.Token) Then
                Return item.GetFullName()
            End If
        Next
        For Each keyValuePair As KeyValuePair(Of String, Tuple(Of String, String)) In _tokens
            Dim num As Integer = text.IndexOf(keyValuePair.Key, StringComparison.Ordinal)
            If num >= 0 Then
                Dim value As String = text.Substring(num + keyValuePair.Key.Length)
                Return keyValuePair.Value.Item1 & ResolveSuffixPair(keyValuePair.Value.Item2, value)
            End If
        Next
        ' Longest first, so a prefix that is the start of a longer one cannot claim text meant for
        ' the longer one. The first prefix that matches ends the search even when its remainder is
        ' not one of the three accepted values.
        For Each prefix As String In _aliasPrefixes.OrderByDescending(Function(x) x.Length)
            If text.StartsWith(prefix, StringComparison.Ordinal) Then
                Dim rest As String = text.Substring(prefix.Length)
                If rest = Resources.StringTable.GetText0() OrElse rest = Resources.StringTable.GetText3() OrElse rest = Resources.StringTable.GetText10() Then
                    Return prefix & Resources.StringTable.GetText2()
                End If
                Return text
            End If
        Next
        Return text
    End Function

    ''' <summary>
    ''' Covers every basic node in every context, not only consumer nodes, and rewrites just the PLS
    ''' start and end names.
    ''' </summary>
    Public Sub ExpandNodeNames()
        For Each context As ContextItem In _contexts
            For Each pat_Node As Pat_Node In context.BasicNodes
                If pat_Node IsNot Nothing Then
                    pat_Node.PLSStartName = ExpandToken(pat_Node.PLSStartName)
                    pat_Node.PLSEndName = ExpandToken(pat_Node.PLSEndName)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes each backed-up name back, then removes every NodeDictionary key that starts with the
    ''' token prefix. That includes keys this instance did not add.
    ''' </summary>
    Public Sub RestoreEndpoints()
        For Each item As Tuple(Of Pat_Node, Boolean, String) In _endpointBackups
            If item.Item2 Then
                item.Item1.StartName = item.Item3
            Else
                item.Item1.EndName = item.Item3
            End If
        Next
        _endpointBackups.Clear()
        For Each context As ContextItem In _contexts
            ' The keys are copied to a list first, because removing entries while enumerating the
            ' dictionary itself would throw.
            For Each key As String In (From x In context.NodeDictionary.Keys Where x.StartsWith(Resources.StringTable.GetText8(), StringComparison.Ordinal)).ToList()
                context.NodeDictionary.Remove(key)
            Next
        Next
    End Sub

    ''' <summary>
    ''' The context is found by reference identity of its geometry. On every failure fullName is set
    ''' to the GetText0 string and False is returned. Success needs a found, non-ghost node that has
    ''' a full name and can be mapped, but the name returned comes from the found node, not from the
    ''' mapped one.
    ''' </summary>
    Public Function TryGetFullName(geometry As Object, nodeName As String, ByRef fullName As String) As Boolean
        fullName = Resources.StringTable.GetText0()
        Dim context As ContextItem = _contexts.FirstOrDefault(Function(x) x.Geometry Is geometry)
        If context Is Nothing Then
            Return False
        End If
        Dim pat_Node As Pat_Node = context.FindNode(nodeName)
        If pat_Node Is Nothing OrElse IsGhostNode(context, pat_Node) OrElse String.IsNullOrWhiteSpace(pat_Node.FullPLSName) Then
            Return False
        End If
        Dim pat_Node2 As Pat_Node = context.MapNode(pat_Node)
        If pat_Node2 Is Nothing Then
            Return False
        End If
        fullName = pat_Node.FullPLSName
        Return True
    End Function

    ''' <summary>
    ''' A blank name gives the GetText0 string; a name with no recognised ending comes back
    ''' unchanged.
    ''' </summary>
    Public Shared Function StripSuffix(name As String) As String
        If String.IsNullOrWhiteSpace(name) Then
            Return Resources.StringTable.GetText0()
        End If
        Dim text As String = GetSuffix(name)
        If text = Resources.StringTable.GetText0() Then
            Return name
        End If
        Return name.Substring(0, name.Length - text.Length)
    End Function

    ''' <summary>
    ''' Endings are tested in a fixed order and the first match wins, so this order decides the
    ''' result when more than one ending fits.
    ''' </summary>
    Public Shared Function GetSuffix(name As String) As String
        If String.IsNullOrWhiteSpace(name) Then
            Return Resources.StringTable.GetText0()
        End If
        If name.EndsWith(Resources.StringTable.GetText11(), StringComparison.Ordinal) Then
            Return Resources.StringTable.GetText11()
        End If
        If name.EndsWith(Resources.StringTable.GetText12(), StringComparison.Ordinal) Then
            Return Resources.StringTable.GetText12()
        End If
        If name.EndsWith(Resources.StringTable.GetText13(), StringComparison.Ordinal) Then
            Return Resources.StringTable.GetText13()
        End If
        If name.EndsWith(Resources.StringTable.GetText2(), StringComparison.Ordinal) Then
            Return Resources.StringTable.GetText2()
        End If
        Return Resources.StringTable.GetText0()
    End Function

    ''' <summary>
    ''' Also recognises the GetText3 ending, tested before all the endings GetSuffix knows.
    ''' </summary>
    Public Shared Function GetSuffixOrDefault(name As String) As String
        If Not String.IsNullOrWhiteSpace(name) AndAlso name.EndsWith(Resources.StringTable.GetText3(), StringComparison.Ordinal) Then
            Return Resources.StringTable.GetText3()
        End If
        Return GetSuffix(name)
    End Function

    ''' <summary>
    ''' The first value sets flags, with the GetText11 ending counting as both the GetText12 and
    ''' GetText13 flags. The second value toggles one flag, and a second value equal to the
    ''' GetText11 ending has no effect. For example, first = GetText11 and second = GetText12 leaves
    ''' only the GetText13 flag, which is returned. No flags gives the GetText2 default.
    ''' </summary>
    Public Shared Function MergeSuffixes(first As String, second As String) As String
        Dim hashSet As New HashSet(Of String)(StringComparer.Ordinal)
        If first = Resources.StringTable.GetText12() OrElse first = Resources.StringTable.GetText11() Then
            hashSet.Add(Resources.StringTable.GetText12())
        End If
        If first = Resources.StringTable.GetText13() OrElse first = Resources.StringTable.GetText11() Then
            hashSet.Add(Resources.StringTable.GetText13())
        End If
        If second = Resources.StringTable.GetText12() Then
            If Not hashSet.Add(Resources.StringTable.GetText12()) Then
                hashSet.Remove(Resources.StringTable.GetText12())
            End If
        ElseIf second = Resources.StringTable.GetText13() AndAlso Not hashSet.Add(Resources.StringTable.GetText13()) Then
            hashSet.Remove(Resources.StringTable.GetText13())
        End If
        If hashSet.Contains(Resources.StringTable.GetText12()) AndAlso hashSet.Contains(Resources.StringTable.GetText13()) Then
            Return Resources.StringTable.GetText11()
        ElseIf hashSet.Contains(Resources.StringTable.GetText12()) Then
            Return Resources.StringTable.GetText12()
        ElseIf hashSet.Contains(Resources.StringTable.GetText13()) Then
            Return Resources.StringTable.GetText13()
        Else
            Return Resources.StringTable.GetText2()
        End If
    End Function

    ''' <summary>
    ''' Unlike MergeSuffixes, both values toggle, and the GetText11 ending toggles both flags. For
    ''' example, GetText12 then GetText11 turns the GetText12 flag on and off again and turns the
    ''' GetText13 flag on, so GetText13 is returned. Two equal values cancel out and give the
    ''' GetText2 default.
    ''' </summary>
    Public Shared Function ResolveSuffixPair(first As String, second As String) As String
        Dim hashSet As New HashSet(Of String)(StringComparer.Ordinal)
        For Each text As String In {first, second}
            If text = Resources.StringTable.GetText12() OrElse text = Resources.StringTable.GetText11() Then
                If Not hashSet.Add(Resources.StringTable.GetText12()) Then
                    hashSet.Remove(Resources.StringTable.GetText12())
                End If
            End If
            If text = Resources.StringTable.GetText13() OrElse text = Resources.StringTable.GetText11() Then
                If Not hashSet.Add(Resources.StringTable.GetText13()) Then
                    hashSet.Remove(Resources.StringTable.GetText13())
                End If
            End If
        Next
        If hashSet.Contains(Resources.StringTable.GetText12()) AndAlso hashSet.Contains(Resources.StringTable.GetText13()) Then
            Return Resources.StringTable.GetText11()
        ElseIf hashSet.Contains(Resources.StringTable.GetText12()) Then
            Return Resources.StringTable.GetText12()
        ElseIf hashSet.Contains(Resources.StringTable.GetText13()) Then
            Return Resources.StringTable.GetText13()
        Else
            Return Resources.StringTable.GetText2()
        End If
    End Function

    ''' <summary>
    ''' Results come in start-then-end order, and a ghost reached by both names is listed once.
    ''' </summary>
    Private Shared Function GetGhostEndpoints(context As ContextItem, node As Pat_Node) As List(Of Pat_Node)
        Dim list As New List(Of Pat_Node)()
        For Each endName As String In {node.StartName, node.EndName}
            Dim pat_Node As Pat_Node = context.FindNode(endName)
            If pat_Node IsNot Nothing AndAlso IsGhostNode(context, pat_Node) AndAlso Not list.Contains(pat_Node) Then
                list.Add(pat_Node)
            End If
        Next
        Return list
    End Function

    ''' <summary>
    ''' An alias already kept for the same consumer and ghost node is reused; a new one is returned
    ''' without being added to _aliases. Candidates are non-ghost nodes equal to the ghost within a
    ''' tolerance of 0.00002, taken from reachable contexts and de-duplicated by key. No candidates
    ''' gives Nothing, which leads to a promotion.
    ''' </summary>
    Private Function FindOrCreateAlias(context As ContextItem, ghostNode As Pat_Node) As [Alias]
        Dim existing As [Alias] = _aliases.FirstOrDefault(Function(x) x.ConsumerContext Is context AndAlso x.GhostNode Is ghostNode)
        If existing IsNot Nothing Then
            Return existing
        End If
        Dim list As New List(Of AliasCandidate)()
        For Each item As ContextItem In FindMatchingContexts(context, ghostNode)
            For Each pat_Node2 As Pat_Node In item.AllNodes
                Dim candidate As AliasCandidate = If(pat_Node2 Is Nothing OrElse IsGhostNode(item, pat_Node2) OrElse Not pat_Node2.IsEqual(ghostNode, 0.00002D), Nothing, CreateCandidate(item, pat_Node2))
                If candidate IsNot Nothing AndAlso Not list.Any(Function(x) x.GetKey() = candidate.GetKey()) Then
                    list.Add(candidate)
                End If
            Next
        Next
        If list.Count = 0 Then
            Return Nothing
        End If
        ' Sorting a Boolean in descending order puts ready candidates (True) first, then lower
        ' physical-context Order.
        list = list.OrderByDescending(Function(x) x.IsReady()).ThenBy(Function(x) x.PhysicalContext.Order).ToList()
        Dim source As List(Of KeyValuePair(Of String, String)) = list.Select(Function(x) New KeyValuePair(Of String, String)(x.PhysicalContext.Name, x.GetFullName())).Where(Function(x) Not String.IsNullOrWhiteSpace(x.Value)).ToList()
        ' Candidates with a blank full name are ignored here; two or more different non-blank
        ' names make the alias ambiguous, and the message lists each context with its name.
        If source.Select(Function(x) x.Value).Distinct(StringComparer.Ordinal).ToList().Count > 1 Then
            Throw New InvalidOperationException(String.Format(Resources.StringTable.GetText4(), ghostNode.Name, context.Name, String.Join(Resources.StringTable.GetText5(), source.Select(Function(x) x.Key & Resources.StringTable.GetCachedString1103() & x.Value).Distinct(StringComparer.Ordinal))))
        End If
        _tokenCounter += 1
        Return New [Alias](Resources.StringTable.GetText8() & _tokenCounter & Resources.StringTable.GetText9(), context, ghostNode, list)
    End Function

    ''' <summary>
    ''' Breadth-first search through ConnectedContexts that passes only through contexts holding a
    ''' node equal to the target, so a context without a match also blocks everything beyond it. The
    ''' starting context is marked visited up front and never appears in the result. Neighbours are
    ''' taken by Order, so the result order is repeatable.
    ''' </summary>
    Private Shared Function FindMatchingContexts(context As ContextItem, target As Pat_Node) As List(Of ContextItem)
        Dim list As New List(Of ContextItem)()
        Dim hashSet As New HashSet(Of ContextItem)() From {
            context
        }
        Dim queue As New Queue(Of ContextItem)()
        For Each connected As ContextItem In context.ConnectedContexts.OrderBy(Function(x) x.Order)
            If connected IsNot Nothing AndAlso connected.AllNodes.Any(Function(x) x IsNot Nothing AndAlso x.IsEqual(target, 0.00002D)) AndAlso hashSet.Add(connected) Then
                queue.Enqueue(connected)
            End If
        Next
        While queue.Count > 0
            Dim current As ContextItem = queue.Dequeue()
            list.Add(current)
            For Each connected As ContextItem In current.ConnectedContexts.OrderBy(Function(x) x.Order)
                If connected IsNot Nothing AndAlso connected.AllNodes.Any(Function(x) x IsNot Nothing AndAlso x.IsEqual(target, 0.00002D)) AndAlso hashSet.Add(connected) Then
                    queue.Enqueue(connected)
                End If
            Next
        End While
        Return list
    End Function

    Private Shared Function CreateCandidate(context As ContextItem, node As Pat_Node) As AliasCandidate
        Dim pat_Node As Pat_Node = context.MapNode(node)
        If pat_Node Is Nothing Then
            Return Nothing
        End If
        ' Without a representative context, the node's own context is treated as the physical one.
        Dim physical As ContextItem = If(context.RepresentativeContext, context)
        Dim pat_Node2 As Pat_Node = If(physical Is context, pat_Node, physical.MapNode(pat_Node))
        If pat_Node2 Is Nothing Then
            ' If mapping into the physical context fails, the node at the same index in the
            ' physical context's BasicNodes is used, as long as that index is in range.
            Dim num As Integer = context.IndexOfNode(pat_Node)
            If num >= 0 AndAlso num < physical.BasicNodes.Count Then
                pat_Node2 = physical.BasicNodes(num)
            End If
        End If
        If pat_Node2 Is Nothing OrElse IsGhostNode(physical, pat_Node2) Then
            Return Nothing
        End If
        ' A node with no full name is usable only if it is not a framework node and has both
        ' endpoint names.
        If String.IsNullOrWhiteSpace(pat_Node2.FullPLSName) AndAlso (pat_Node2.FrameWorkNode OrElse String.IsNullOrWhiteSpace(pat_Node2.StartName) OrElse String.IsNullOrWhiteSpace(pat_Node2.EndName)) Then
            Return Nothing
        End If
        ' The suffix comes from the matched node's own name, not from the physical node's name.
        Dim text As String = GetSuffix(node.Name)
        If String.IsNullOrWhiteSpace(text) Then
            text = Resources.StringTable.GetText2()
        End If
        Return New AliasCandidate(context, node, physical, pat_Node2, text)
    End Function

    ''' <summary>
    ''' A node counts as a ghost if it is one itself or if its mapped node is one; Nothing is never
    ''' a ghost.
    ''' </summary>
    Private Shared Function IsGhostNode(context As ContextItem, node As Pat_Node) As Boolean
        If node Is Nothing Then
            Return False
        End If
        If node.IsGhost Then
            Return True
        End If
        Dim pat_Node As Pat_Node = context.MapNode(node)
        Return pat_Node IsNot Nothing AndAlso pat_Node.IsGhost
    End Function
End Class
End Namespace
