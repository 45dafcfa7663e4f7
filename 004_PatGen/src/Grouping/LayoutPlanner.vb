' Validates semicolon-separated member records and, when per-record division counts are requested,
' renumbers every member id consecutively from 1. It also rewrites the divided records' id, kind
' and count fields and rebuilds the length entries to match. TryPlan drives this: it checks the
' division map, parses each record through ParseMember, and rejects ids that appear in two
' records. It then either returns the input unchanged or renumbers every record, with BuildLengths
' producing the length list sorted by CompareLengthTexts. The result is a LayoutSnapshot, and any
' failure is reported through the ByRef message.
Imports AlreTor

Namespace Grouping
Friend NotInheritable Class LayoutPlanner

    Private Sub New()
    End Sub

    'parsed member record
    Private NotInheritable Class FaceRecord
        Friend ReadOnly Property SourceText As String
        ''' <summary>
        ''' Holds the raw ';'-split array; TryPlan clones it before editing.
        ''' </summary>
        Friend ReadOnly Property Fields As String()
        ''' <summary>
        ''' Holds every non-empty token of field 0 as written, duplicates included, while MemberIds
        ''' holds each parsed id once in first-seen order.
        ''' </summary>
        Friend ReadOnly Property MemberTokens As List(Of String)
        Friend ReadOnly Property MemberIds As List(Of Integer)
        Friend ReadOnly Property Divisions As Integer
        Friend ReadOnly Property FaceBlockCount As Integer
        Friend ReadOnly Property IsCrossWithoutNode As Boolean

        ' initialize parsed member record
        Friend Sub New(srcText As String, textFields As String(), tokens As IEnumerable(Of String),
                    ids As IEnumerable(Of Integer), divisionCount As Integer,
                    blockCount As Integer, isCrossNoNode As Boolean)

            SourceText = srcText
            Fields = textFields
            MemberTokens = tokens.ToList
            MemberIds = ids.ToList
            Divisions = divisionCount
            FaceBlockCount = blockCount
            IsCrossWithoutNode = isCrossNoNode
        End Sub
    End Class

    ' check members
    Friend Shared Function TryPlan(
        memberTexts As IEnumerable(Of String),
        customDivisions As IDictionary(Of Integer, Integer),
        lengthTexts As IEnumerable(Of String),
        ByRef result As LayoutSnapshot,
        ByRef message As String) As Boolean

        ' On any failure, result stays Nothing and message holds the reason. On success, message
        ' keeps this initial value.
        result = Nothing
        message = My.Resources.Str_CheckMember_SummaryNoChanges

        If memberTexts Is Nothing Then
            message = My.Resources.Str_CheckMember_ValidateInputMissing
            Return False
        End If

        Dim sourceTexts As List(Of String) = memberTexts.ToList
        Dim normalizedDivisions As New Dictionary(Of Integer, Integer)

        If customDivisions IsNot Nothing Then
            For Each item In customDivisions
                ' Keys must index into the member list and counts must be at least 1; for example,
                ' key 3 with only 3 members fails. Accepted entries are copied into a plain
                ' dictionary.
                If item.Key < 0 OrElse item.Key >= sourceTexts.Count Then
                    message = String.Format(My.Resources.Str_CheckMember_ValidateDivisionIndexInvalidFormat, item.Key)
                    Return False
                End If

                If item.Value < 1 Then
                    message = String.Format(My.Resources.Str_CheckMember_ValidateDivisionCountInvalidFormat, item.Key, item.Value)
                    Return False
                End If

                normalizedDivisions(item.Key) = item.Value
            Next
        End If

        Dim parsedRecords As New List(Of FaceRecord)
        Dim usedMemberIds As New HashSet(Of Integer)

        For i As Integer = 0 To sourceTexts.Count - 1
            Dim parsedRecord As FaceRecord = Nothing
            ' Records are parsed in order, and the first invalid one stops planning with its
            ' message. An id found in two different records is also rejected, while repeats inside
            ' one record were already dropped by ParseMember.
            If Not ParseMember(sourceTexts(i), i, parsedRecord, message) Then Return False

            For Each memberId As Integer In parsedRecord.MemberIds
                If Not usedMemberIds.Add(memberId) Then
                    message = String.Format(My.Resources.Str_CheckMember_ValidateDuplicateMemberIdFormat, memberId)
                    Return False
                End If
            Next

            parsedRecords.Add(parsedRecord)
        Next

        ' Without requested divisions nothing is renumbered: members and lengths are returned as
        ' given, a null length list becomes empty, and every id maps to itself. The next prefix is
        ' one past the largest id, for example 6 for ids 1, 2 and 5, or 1 when there are no ids.
        If normalizedDivisions.Count = 0 Then
            Dim stableIdMap As Dictionary(Of Integer, Integer) = usedMemberIds.ToDictionary(Function(x) x, Function(x) x)
            Dim normalizedLengths As List(Of String) = If(lengthTexts, Enumerable.Empty(Of String)()).ToList
            Dim nextPrefix As Integer = If(usedMemberIds.Count = 0, 1, usedMemberIds.Max + 1)

            result = New LayoutSnapshot(sourceTexts, normalizedLengths, stableIdMap, Enumerable.Empty(Of Integer)(), Enumerable.Empty(Of MemberDivisionRecord)(), nextPrefix)
            Return True
        End If

        Dim affectedOldIds As New HashSet(Of Integer)

        ' A record marked cross without node cannot be divided, and the error names that record's
        ' first id. The old ids of all divided records are collected because their length entries
        ' are replaced below.
        For Each item In normalizedDivisions
            Dim record As FaceRecord = parsedRecords(item.Key)

            If record.IsCrossWithoutNode Then
                message = String.Format(My.Resources.Str_CheckMember_ValidateCrossDivideUnsupportedFormat, record.MemberIds.First)
                Return False
            End If

            affectedOldIds.UnionWith(record.MemberIds)
        Next

        ' Length entries are checked against the affected ids by PanelNumbering before any text is
        ' rebuilt.
        If Not PanelNumbering.ValidateEntryReferences(lengthTexts, affectedOldIds, message) Then Return False

        Dim newMemberTexts As New List(Of String)
        Dim newStableIdMap As New Dictionary(Of Integer, Integer)
        Dim changes As New List(Of MemberDivisionRecord)
        Dim nextMemberPrefix As Integer = 1

        ' Every record, divided or not, gets a fresh consecutive id range. Its size is the
        ' requested count times FaceBlockCount for a divided record, the existing Divisions times
        ' FaceBlockCount otherwise, or the current id count for a cross-without-node record.
        ' Example: an undivided double-face record with 2 divisions takes ids 1 to 4, then a
        ' single-face record divided into 3 takes 5 to 7, leaving 8.
        For i As Integer = 0 To parsedRecords.Count - 1
            Dim record As FaceRecord = parsedRecords(i)
            Dim isDivided As Boolean = normalizedDivisions.ContainsKey(i)
            Dim divisionCount As Integer = If(isDivided, normalizedDivisions(i), record.Divisions)
            Dim newMemberCount As Integer = If(record.IsCrossWithoutNode, record.MemberIds.Count, divisionCount * record.FaceBlockCount)
            Dim newMemberIds As List(Of Integer) = Enumerable.Range(nextMemberPrefix, newMemberCount).ToList
            nextMemberPrefix += newMemberCount

            ' Cloned so the parsed record's field array stays unchanged.
            Dim memberFields As String() = CType(record.Fields.Clone, String())
            ' A divided record gets the new ids joined in field 0, a single or multi division kind
            ' in field 1, and the count in field 4. Its old ids get no mapping, and the change is
            ' recorded for BuildLengths.
            If isDivided Then
                memberFields(0) = String.Join(My.Resources.Str_CheckMember_MemberJoinToken, newMemberIds.Select(Function(x) x.ToString))
                memberFields(1) = If(divisionCount = 1, My.Resources.Str_CheckMember_DivideSingle, My.Resources.Str_CheckMember_DivideMulti)
                memberFields(4) = divisionCount.ToString
                changes.Add(New MemberDivisionRecord(i, record.MemberIds, newMemberIds, record.Divisions, divisionCount, record.FaceBlockCount))
            Else
                ' ParseMember guarantees the id count equals Divisions times FaceBlockCount for
                ' records that are not cross without node, and a cross-without-node range uses its
                ' own id count. Both lists therefore have the same length and map old ids to new
                ' ones by position. Tokens are then rewritten through the map, which now includes
                ' this record's ids.
                For memberIndex As Integer = 0 To record.MemberIds.Count - 1
                    newStableIdMap(record.MemberIds(memberIndex)) = newMemberIds(memberIndex)
                Next

                memberFields(0) = String.Join(My.Resources.Str_CheckMember_MemberJoinToken, record.MemberTokens.Select(Function(x) PanelNumbering.RenumberMemberNumText(x, newStableIdMap)))
            End If

            newMemberTexts.Add(String.Join(My.Resources.Str_CheckMember_FieldJoinToken, memberFields))
        Next

        Dim normalizedEffectiveLengths As List(Of String) = BuildLengths(lengthTexts, affectedOldIds, newStableIdMap, changes)
        result = New LayoutSnapshot(newMemberTexts, normalizedEffectiveLengths, newStableIdMap, affectedOldIds, changes, nextMemberPrefix)
        Return True
    End Function

    ' parse member
    Private Shared Function ParseMember(memberText As String, memberIndex As Integer,
                                        ByRef parsedRecord As FaceRecord,
                                        ByRef message As String) As Boolean

        ' Fields are separated by ';' and at least 11 are required. Field 0 holds ids, field 1 the
        ' division kind, field 4 the division count and field 5 the face setting.
        parsedRecord = Nothing

        If String.IsNullOrWhiteSpace(memberText) Then
            message = String.Format(My.Resources.Str_CheckMember_ValidateMemberEmpty, memberIndex)
            Return False
        End If

        Dim fields As String() = memberText.Split(New Char() {";"c})
        If fields.Length < 11 Then
            message = String.Format(My.Resources.Str_CheckMember_ValidateFieldCountInvalid, memberIndex)
            Return False
        End If

        Dim idFields As String() = fields(0).Split(New Char() {","c})
        ' Ids are split on ',' and trimmed, and empty pieces are dropped, so "3, ,4" gives tokens
        ' 3 and 4.
        Dim tokens As List(Of String) = idFields.Select(Function(x) x.Trim).Where(Function(x) x.Length > 0).ToList

        If tokens.Count = 0 Then
            message = String.Format(My.Resources.Str_CheckMember_ValidateMemberIdEmpty, memberIndex)
            Return False
        End If

        Dim memberIds As New List(Of Integer)
        Dim usedIds As New HashSet(Of Integer)

        Dim currentId As Integer
        For Each token As String In tokens
            If Not PanelNumbering.TryParseMemberNum(token, currentId) OrElse currentId < 1 Then
                message = String.Format(My.Resources.Str_CheckMember_ValidateMemberIdInvalidFormat, token, memberIndex)
                Return False
            End If

            ' Each token must parse to an id of at least 1. A repeated id stays in tokens but is
            ' added to memberIds only once, so "3,3,4" gives ids 3 and 4.
            If usedIds.Add(currentId) Then memberIds.Add(currentId)
        Next

        Dim memberDivideCount As Integer
        If Not Integer.TryParse(fields(4).Trim, memberDivideCount) OrElse memberDivideCount < 1 Then
            message = String.Format(My.Resources.Str_CheckMember_ValidateMemberDivideInvalidFormat, memberIndex)
            Return False
        End If

        ' Field 5 matching the double-face text, ignoring case, means two blocks; any other value
        ' means one.
        Dim faceBlockCount As Integer = If(String.Equals(fields(5).Trim, My.Resources.Str_CheckMember_FaceDouble, StringComparison.OrdinalIgnoreCase), 2, 1)
        Dim isCrossWithoutNode As Boolean = String.Equals(fields(1).Trim, My.Resources.Str_CheckMember_DivideNone, StringComparison.OrdinalIgnoreCase)

        ' For a record that is not cross without node, the id count must equal divisions times
        ' blocks; for example, 3 divisions on a double face need 6 ids. Cross-without-node records
        ' skip this check.
        Dim sourceLeafCount As Integer = memberDivideCount * faceBlockCount

        If Not isCrossWithoutNode AndAlso memberIds.Count <> sourceLeafCount Then
            message = String.Format(My.Resources.Str_CheckMember_ValidateMemberLeafCountMismatchFormat, memberIndex, memberIds.Count, sourceLeafCount, memberDivideCount)
            Return False
        End If

        parsedRecord = New FaceRecord(memberText, fields, tokens, memberIds, memberDivideCount, faceBlockCount, isCrossWithoutNode)
        Return True
    End Function

    ' build lengths
    Private Shared Function BuildLengths(lengthTexts As IEnumerable(Of String), affectedOldIds As HashSet(Of Integer),
                                         stableIdMap As Dictionary(Of Integer, Integer), changes As IEnumerable(Of MemberDivisionRecord)) As List(Of String)
        ' Blank entries are dropped. An entry whose first field parses to an affected old id is
        ' dropped, to be replaced below. Any other entry, including one whose first field does not
        ' parse, has field 0 and fields 2 to 5 (as many as exist) renumbered through the map,
        ' while field 1 and later fields are kept.
        Dim ret As New List(Of String)

        If lengthTexts IsNot Nothing Then
            For Each Lengthtext As String In lengthTexts
                If String.IsNullOrWhiteSpace(Lengthtext) Then Continue For

                Dim fields As String() = Lengthtext.Split(New Char() {";"c})
                If fields.Length = 0 Then Continue For

                Dim lengthId As Integer
                If Not PanelNumbering.TryParseMemberNum(fields(0), lengthId) OrElse Not affectedOldIds.Contains(lengthId) Then
                    fields(0) = PanelNumbering.RenumberMemberNumText(fields(0), stableIdMap)

                    For fieldIndex As Integer = 2 To Math.Min(5, fields.Length - 1)
                        fields(fieldIndex) = PanelNumbering.RenumberReferences(fields(fieldIndex), stableIdMap)
                    Next

                    ret.Add(String.Join(My.Resources.Str_CheckMember_FieldJoinToken, fields))
                End If
            Next
        End If

        ' Each new id of a divided record gets one fresh entry from the new-length format, so
        ' dividing into 3 on a double face adds 6 entries.
        For Each change As MemberDivisionRecord In changes
            For Each memberId As Integer In change.NewMemberIds
                ret.Add(String.Format(My.Resources.Str_CheckMember_NewLengthTextFormat, memberId))
            Next
        Next

        ' Sorted so that kept and new entries interleave by id rather than staying in append
        ' order.
        ret.Sort(AddressOf CompareLengthTexts)
        Return ret
    End Function

    ' compare length texts
    Private Shared Function CompareLengthTexts(firstText As String, secondText As String) As Integer
        ' Compares only the first ';' field of each text, and a null text is read as the
        ' no-changes text. Two numeric ids order by value, so "2" precedes "10", and equal ids
        ' fall through to an ordinal comparison. A numeric id sorts before a non-numeric one.
        Dim firstIdText As String = (If(firstText, My.Resources.Str_CheckMember_SummaryNoChanges)).Split(New Char() {";"c})(0)
        Dim secondIdText As String = (If(secondText, My.Resources.Str_CheckMember_SummaryNoChanges)).Split(New Char() {";"c})(0)
        Dim firstId As Integer
        Dim secondId As Integer
        Dim firstIsNumeric As Boolean = PanelNumbering.TryParseMemberNum(firstIdText, firstId)
        Dim secondIsNumeric As Boolean = PanelNumbering.TryParseMemberNum(secondIdText, secondId)

        If firstIsNumeric AndAlso secondIsNumeric Then
            Dim idComparison As Integer = firstId.CompareTo(secondId)
            If idComparison <> 0 Then Return idComparison
        ElseIf firstIsNumeric Then
            Return -1
        ElseIf secondIsNumeric Then
            Return 1
        End If

        Return String.Compare(firstIdText, secondIdText, StringComparison.Ordinal)
    End Function
End Class
End Namespace
