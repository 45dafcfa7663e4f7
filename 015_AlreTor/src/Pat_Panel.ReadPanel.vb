' Reads panel-pattern definitions and turns them into member data for a Pat_Panel. ReadPanel takes
' one named pattern's block of lines from PanelLibraryCache or from a library file.
' ReadEffectiveLengFacVariableAnalysis parses lines like these into each member's effective-length
' and bending factors. To do so it calls RemoveBracketsAndComputeSubmemberLen to evaluate
' expressions built from submember lengths. AlignMember sets symmetry codes and multipliers and
' appends mirrored clones to QuadMembers or QuadSubMembers, and
' RemoveUnwantedNodesFromBasicNodeList drops BasicNodes that members do not use.
Imports Microsoft.VisualBasic.Interaction
Imports AlreTor.Pat_ModelIntegration
Imports System.IO
Partial Public Class Pat_Panel
    Inherits PanelsInfo

#Region "Properties"

    ''' <summary>
    ''' GetRecommendedMemberClassRank uses the index of a matching entry as its rank and the array
    ''' length as the rank for no match.
    ''' </summary>
    Private Shared ReadOnly dQ As String()

#End Region

#Region "Methods"
    ''' <summary>
    ''' Scans the definition lines from index 1 onward for any that name curMember, and sets its
    ''' effective-length type, its Rxfac, Ryfac and Rminfac factors and its bending factor. Field 0
    ''' of a line is a semicolon-separated list of member numbers, field 1 is the type, fields 2 to
    ''' 4 hold the three factors or expressions, and an optional field 5 picks the bending factor.
    ''' startnode and endnode bound the line whose crossing with the member the end-to-end type
    ''' uses. Exit For leaves only the inner loop, so a later line naming the same member overwrites
    ''' what an earlier one set.
    ''' </summary>
    Private Sub ReadEffectiveLengFacVariableAnalysis(ByRef curMember As Pat_Member, lsCurMembers As String(), ByVal startnode As Pat_Node, ByVal endnode As Pat_Node)

        Dim j As Integer
        Dim ListofArrayLines As String
        Dim ListofAnalysis As String
        ' Receives the crossing point from Pat_Math.ComputeCrossPoint in the end-to-end case and
        ' is not read otherwise.
        Dim Temp As Pat_Node = New Pat_Node

        With curMember
            For index2 As Integer = 1 To lsCurMembers.Length - 1
                For j = 0 To Split(Split(lsCurMembers(index2), PanelTypeCommaDelimiter)(0), PanelTypeSemiColonDelimiter).Length - 1

                    If Split(Split(lsCurMembers(index2), PanelTypeCommaDelimiter)(0), PanelTypeSemiColonDelimiter)(j) = .MemberNum Then

                        ' An NA type is treated as constant, so its fields are read below as plain
                        ' numbers.
                        If Split(lsCurMembers(index2), PanelTypeCommaDelimiter)(1) = PanelNA Then
                            .PG_EffecLenType = PanelTypeConstant
                        Else
                            .PG_EffecLenType = Split(lsCurMembers(index2), PanelTypeCommaDelimiter)(1)
                        End If

                        ' An empty field leaves the member's existing factor as it was, so only
                        ' filled fields override earlier values.
                        If .PG_EffecLenType = PanelTypeConstant Then
                            If Not Split(lsCurMembers(index2), PanelTypeCommaDelimiter)(2) = vbNullString Then
                                .Rxfac = Split(lsCurMembers(index2), PanelTypeCommaDelimiter)(2)
                            End If
                            If Not Split(lsCurMembers(index2), PanelTypeCommaDelimiter)(3) = vbNullString Then
                                .Ryfac = Split(lsCurMembers(index2), PanelTypeCommaDelimiter)(3)
                            End If
                            If Not Split(lsCurMembers(index2), PanelTypeCommaDelimiter)(4) = vbNullString Then
                                .Rminfac = Split(lsCurMembers(index2), PanelTypeCommaDelimiter)(4)
                            End If
                        ' Each field here is an expression that
                        ' RemoveBracketsAndComputeSubmemberLen turns into a ratio of summed
                        ' submember lengths to this member's own submember length.
                        ElseIf .PG_EffecLenType = PanelTypeEulerLocalNumbering Then
                            ListofAnalysis = Split(lsCurMembers(index2), PanelTypeCommaDelimiter)(2)
                            .Rxfac = System.Convert.ToDouble(Me.RemoveBracketsAndComputeSubmemberLen(ListofAnalysis, CInt(.MemberNum)))
                            ListofAnalysis = Split(lsCurMembers(index2), PanelTypeCommaDelimiter)(3)
                            .Ryfac = System.Convert.ToDouble(Me.RemoveBracketsAndComputeSubmemberLen(ListofAnalysis, CInt(.MemberNum)))
                            ListofAnalysis = Split(lsCurMembers(index2), PanelTypeCommaDelimiter)(4)
                            .Rminfac = System.Convert.ToDouble(Me.RemoveBracketsAndComputeSubmemberLen(ListofAnalysis, CInt(.MemberNum)))
                        ' L1 and L2 are the distances from the crossing point to the member's
                        ' start and end. The minor and unbraced factors both take the longer part
                        ' as a fraction of L1 + L2, so for L1 = 3 and L2 = 1 both become 0.75.
                        ElseIf .PG_EffecLenType = PanelTypeEulerEndToEnd Then
                            Pat_Math.ComputeCrossPoint(Temp, .StartNode, .EndNode, startnode, endnode, PanelNA)
                            Dim L1 As Decimal = Math.Sqrt((Temp.x - .StartNode.x) ^ 2 + (Temp.y - .StartNode.y) ^ 2 + (Temp.z - .StartNode.z) ^ 2)
                            Dim L2 As Decimal = Math.Sqrt((Temp.x - .EndNode.x) ^ 2 + (Temp.y - .EndNode.y) ^ 2 + (Temp.z - .EndNode.z) ^ 2)
                            .Rminfac = Math.Max(L1, L2) / (L1 + L2)
                            .Ryfac = Math.Max(L1, L2) / (L1 + L2)
                            ListofArrayLines = Split(lsCurMembers(index2), PanelTypeCommaDelimiter)(2)
                            ' Field 2 picks the major-axis factor. Full gives 1, and Alpha takes
                            ' the larger of (long + half short) and (half long + short) over the
                            ' total: for L1 = 3 and L2 = 1 that is 3.5 / 4 = 0.875. SameAsMinor
                            ' repeats 0.75, and any other value leaves Rxfac unchanged.
                            If ListofArrayLines = PanelTypeFull Then
                                .Rxfac = (L1 + L2) / (L1 + L2)
                            ElseIf ListofArrayLines = PanelTypeAlpha Then
                                .Rxfac = Math.Max(Math.Max(L1, L2) + 0.5 * Math.Min(L1, L2), 0.5 * Math.Max(L1, L2) + Math.Min(L1, L2)) / (L1 + L2)
                            ElseIf ListofArrayLines = PanelTypeSameAsMinor Then
                                .Rxfac = Math.Max(L1, L2) / (L1 + L2)
                            End If
                        End If
                        ' Field 5 is read only when the line has exactly six comma fields. Its
                        ' selector picks the minimum, maximum, major, minor or unbraced factor,
                        ' and an unrecognised selector leaves Bendlenfac unchanged. With any other
                        ' field count the unbraced factor is used.
                        If UBound(Split(lsCurMembers(index2), PanelTypeCommaDelimiter)) = 5 Then
                            .PG_Bendlenfac = Split(lsCurMembers(index2), PanelTypeCommaDelimiter)(5)
                            Select Case .PG_Bendlenfac
                                Case PanelTypeMin
                                    .Bendlenfac = Math.Min(.Rxfac, .Ryfac)
                                Case PanelTypeMax
                                    .Bendlenfac = Math.Max(.Rxfac, .Ryfac)
                                Case PanelTypeMajor
                                    .Bendlenfac = .Rxfac
                                Case PanelTypeMinor
                                    .Bendlenfac = .Ryfac
                                Case PanelTypeUnBraced
                                    .Bendlenfac = .Rminfac
                            End Select

                        Else
                            .Bendlenfac = .Rminfac
                        End If
                        Exit For
                    End If
                Next
            Next
        End With
    End Sub

    ''' <summary>
    ''' Evaluates an expression whose bracketed tokens are submember numbers and divides the result
    ''' by the length of submember Mnum. The first pass lists Mnum and each distinct bracketed
    ''' number. The second pass computes each listed submember's Length3D, puts it in place of the
    ''' bracketed token and keeps Mnum's length as the divisor. For example, with submember 12 of
    ''' length 4 and 7 of length 2, the two bracketed tokens summed become 4+2,
    ''' Pat_Math.RemoveBracketsAndCalculate gives 6, and for Mnum 12 the result is 6 / 4 = 1.5.
    ''' </summary>
    Private Function RemoveBracketsAndComputeSubmemberLen(ByVal ListofAnalysis As String,
                                                          ByVal Mnum As Integer) As Decimal
        Dim FactorSubract As Decimal
        Dim MemNum As New ArrayList
        Dim index As Integer

        ' Mnum is listed first so that its length is looked up even when the expression does not
        ' name it.
        MemNum.Add(CStr(Mnum))
        For index = 0 To ListofAnalysis.Length - 1
            ' The Contains test on the text up to the next closing bracket skips numbers already
            ' listed, so each submember is measured once.
            If CStr(ListofAnalysis(index)) = PanelTypeOpeningBracket AndAlso MemNum.Contains(Split(ListofAnalysis.Substring(index + 1), PanelTypeClosingBracket)(0)) = False Then
                ' The closing bracket is looked for two to five characters ahead, so only tokens
                ' of one to four characters are listed and longer ones stay in the text.
                If CStr(ListofAnalysis(index + 2)) = PanelTypeClosingBracket Then
                    MemNum.Add(CStr(ListofAnalysis(index + 1)))
                ElseIf CStr(ListofAnalysis(index + 3)) = PanelTypeClosingBracket Then
                    MemNum.Add(CStr(ListofAnalysis(index + 1)) & CStr(ListofAnalysis(index + 2)))
                ElseIf CStr(ListofAnalysis(index + 4)) = PanelTypeClosingBracket Then
                    MemNum.Add(CStr(ListofAnalysis(index + 1)) & CStr(ListofAnalysis(index + 2)) & CStr(ListofAnalysis(index + 3)))
                ElseIf CStr(ListofAnalysis(index + 5)) = PanelTypeClosingBracket Then
                    MemNum.Add(CStr(ListofAnalysis(index + 1)) & CStr(ListofAnalysis(index + 2)) & CStr(ListofAnalysis(index + 3)) & CStr(ListofAnalysis(index + 4)))
                End If
            End If
        Next
        Dim j As Integer
        For index = 0 To MemNum.Count - 1
            For i As Integer = 0 To Me.Members.Count - 1
                For j = 0 To CInt(Me.Members(i).Divisions - 1)
                    If Me.Members(i).SubMembers(j).MemberNum = CInt(MemNum(index)) Then
                        Me.Members(i).SubMembers(j).ComputeLengths()
                        ' Only the submember whose number equals Mnum sets the divisor.
                        If MemNum(index) = CStr(Mnum) Then FactorSubract = CDec(Me.Members(i).SubMembers(j).Length3D)
                        ListofAnalysis = ListofAnalysis.Replace(PanelTypeOpeningBracket & MemNum(index) & PanelTypeClosingBracket, (CStr(Me.Members(i).SubMembers(j).Length3D)))
                        ' Moves on to the next listed number after the first submember with that
                        ' number, searching across all members.
                        GoTo line10
                    End If
                Next
            Next
line10:
        Next
        RemoveBracketsAndComputeSubmemberLen = Pat_Math.RemoveBracketsAndCalculate(ListofAnalysis) / FactorSubract
    End Function

    ''' <summary>
    ''' Ranks a member class by the first dQ entry that, with digits stripped from both texts,
    ''' occurs inside the class text ignoring case. Null, blank or unmatched classes get dQ.Length
    ''' and so sort after every matched class. An entry made only of digits strips to an empty
    ''' string, which IndexOf finds in any text, so it matches every class that reaches it.
    ''' </summary>
    Public Shared Function GetRecommendedMemberClassRank(_memberClass As String) As Integer

        If String.IsNullOrWhiteSpace(_memberClass) Then
            Return dQ.Length
        End If

        ' Removing digits makes classes that differ only in their numbers rank the same.
        Dim _classTokens = String.Concat(_memberClass.Where(Function(x) Not Char.IsNumber(x)))

        For index = 0 To dQ.Length - 1

            Dim _targetToken = dQ(index)
            _targetToken = String.Concat(_targetToken.Where(Function(x) Not Char.IsNumber(x)))

            If _classTokens.IndexOf(_targetToken, StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return index
            End If
        Next

        Return dQ.Length

    End Function

    ''' <summary>
    ''' OrderBy is a stable sort, so members of equal rank keep their input order.
    ''' </summary>
    Private Function SortMembers(ByVal memberList As List(Of Pat_Member)) As List(Of Pat_Member)
        Return memberList.OrderBy(Function(m) GetRecommendedMemberClassRank(m.MClass)).ToList()
    End Function

    ''' <summary>
    ''' Orders Pat_IFC_Member lists the same way SortMembers orders Pat_Member lists.
    ''' </summary>
    Private Function SortIFCMembers(ByVal memberList As List(Of Pat_IFC_Member)) As List(Of Pat_IFC_Member)
        Return memberList.OrderBy(Function(m) GetRecommendedMemberClassRank(m.MClass)).ToList()
    End Function


    ''' <summary>
    ''' Removes each non-ghost basic node that no member, except those of class BC, references in
    ''' OrderNodesArray. A reference counts when the ordered node name, cut at the first hash, then
    ''' at the first underscore, then at the first dot, equals the basic node name cut at its first
    ''' hash. Ghost nodes are never removed.
    ''' </summary>
    Private Sub RemoveUnwantedNodesFromBasicNodeList()
        Dim lscons As Integer = 0
        ' Walks backwards so that removing item i does not shift the indices still to be visited.
        For i = Me.BasicNodes.Count - 1 To 0 Step -1
            If Not Me.BasicNodes(i).IsGhost Then
                For j As Integer = 0 To Me.Members.Count - 1
                    ' Members of class BC are not searched, so a node used only by them is
                    ' removed.
                    If Not Me.Members(j).MClass = PanelTypeBC Then
                        For k = 0 To CInt(Me.Members(j).OrderNodesArray.Count - 1)
                            If Split(Split(Split(Me.Members(j).OrderNodesArray(k).Name, PanelTypeHash)(0), _
                                           PanelTypeUnderScore)(0), PanelTypeDot)(0) = Split(Me.BasicNodes(i).Name, _
                                            PanelTypeHash)(0) Then
                                lscons = 1
                                ' The first match ends the search for this node, and lscons = 1
                                ' keeps it.
                                GoTo line10
                            End If
                        Next
                    End If
                Next
line10:
                If lscons = 0 Then
                    Me.BasicNodes.Remove(Me.BasicNodes(i))
                End If

                ' Resets the flag for the next node.
                lscons = 0
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the Panel Line, and the Following lines.
    ''' </summary>
    ''' <param name="PanelFile">Path of the panel library file in which the 
    ''' PanelPattern is looked up.</param>
    ''' <returns>Panel Line, and the Following lines.</returns>
    ''' <remarks>Returns the Panel Line, and the Following lines.</remarks>
    Private Function ReadPanel(ByVal PanelFile As String) As String()
        Dim result As String()

        ' Use the cache system
        If PanelLibraryCache.TryGetPanel(PanelFile, PanelPattern, result) Then
            ' A cache hit that returns a null or empty array is ignored, and the file is read
            ' instead.
            If result IsNot Nothing AndAlso result.Length > 0 Then
                Return result
            End If
        End If

        ' flg_found_patterns turns on at the first header. flg_reading_pattern_header means the
        ' next non-blank line is a pattern name. flg_found_required_pattern means lines are being
        ' collected for PanelPattern.
        Dim flg_found_patterns As Boolean
        Dim flg_reading_pattern_header As Boolean
        Dim flg_found_required_pattern As Boolean
        Dim foundPatterns As List(Of String) = Nothing

        ' Open the library file and start reading
        Using objReader As New StreamReader(PanelFile)
            Do Until objReader.EndOfStream
                Dim rawLine As String = objReader.ReadLine()
                If rawLine Is Nothing Then Exit Do

                ' Headers and names are compared in trimmed form, while body lines are stored as
                ' read.
                Dim tline As String = rawLine.Trim()

                ' Check if we found a panel header
                If tline = PanelTypePAT_PAT Then

                    ' A header after the wanted pattern ends its block, so the rest of the file is
                    ' not read.
                    If flg_found_required_pattern Then
                        ' Required Panelpattern found and the next header was reached,
                        ' so the pattern is read completely
                        result = foundPatterns.ToArray()
                        Return result
                    Else
                        ' Each header resets the collection, so lines of other patterns are
                        ' skipped until the next header.
                        flg_found_patterns = True
                        flg_reading_pattern_header = True
                        flg_found_required_pattern = False
                        foundPatterns = Nothing
                    End If

                Else

                    If flg_found_patterns Then
                        If flg_reading_pattern_header Then

                            ' Blank lines between a header and its name are skipped.
                            If tline.Length = 0 Then Continue Do

                            ' The comparison is ordinal and case-sensitive. Only the first
                            ' non-blank line after a header is taken as a name, whether or not it
                            ' matches.
                            If String.Equals(tline, PanelPattern) Then
                                flg_found_required_pattern = True
                                foundPatterns = New List(Of String)(256)
                                foundPatterns.Add(tline)
                            End If
                            flg_reading_pattern_header = False

                        ElseIf flg_found_required_pattern Then
                            ' Body lines, blank ones included, are kept untrimmed.
                            foundPatterns.Add(rawLine)
                        End If
                    End If
                End If
            Loop
        End Using

        ' Reaching the end of the file while collecting returns the pattern as the last block in
        ' the file. Otherwise the pattern was not found, and the exception names it.
        If flg_found_required_pattern AndAlso Not foundPatterns Is Nothing Then
            result = foundPatterns.ToArray()
            Return result
        Else
            Throw New Exception(PanelPattern & PanelTypeNotFoundinDefinations)
        End If
    End Function


    ''' <summary>
    ''' Sets the member's Symm code and MultFactor from its Symmetry. When a node lies in the
    ''' quadrant the symmetry mirrors from, it adds a clone with negated coordinates to
    ''' QuadSubMembers if blnAddtoQuadSubmember is set, and to QuadMembers if not. A test like -(x)
    ''' &lt; 0 means x &gt; 0, and all tests are strict, so a node on an axis never triggers a
    ''' clone. Each clone's node names are looked up again with FindNodeName.
    ''' </summary>
    Private Sub AlignMember(ByRef CurMember As Pat_Member, ByRef symmCurMember As Pat_Member, Optional ByVal blnAddtoQuadSubmember As Boolean = False)

        With CurMember
            ' A BL member turns its partner into a Left member with factor 1 and itself into a TL
            ' member with factor 2.
            If Not symmCurMember Is Nothing AndAlso symmCurMember.Symmetry = PanelTypeBL Then

                symmCurMember.Symmetry = PanelTypeLeft
                symmCurMember.Symm = PanelTypeorg
                symmCurMember.MultFactor = 1

                ' A clone of the symmetric member is added when either of its ends has x < 0 and y
                ' > 0.
                If (symmCurMember.StartNode.x < 0 And -(symmCurMember.StartNode.y) < 0) _
                    Or (symmCurMember.EndNode.x < 0 And -(symmCurMember.EndNode.y) < 0) Then
                    Dim NewPgMember As Pat_Member = symmCurMember.Clone(False)
                    NewPgMember.StartNode.x = symmCurMember.StartNode.x
                    NewPgMember.StartNode.y = symmCurMember.StartNode.y
                    NewPgMember.StartNode.Name = FindNodeName(NewPgMember.StartNode.x, NewPgMember.StartNode.y, NewPgMember.StartNode.z)
                    NewPgMember.EndNode.x = symmCurMember.EndNode.x
                    NewPgMember.EndNode.y = symmCurMember.EndNode.y
                    NewPgMember.EndNode.Name = FindNodeName(NewPgMember.EndNode.x, NewPgMember.EndNode.y, NewPgMember.EndNode.z)
                    If blnAddtoQuadSubmember Then
                        QuadSubMembers.Add(NewPgMember)
                    Else
                        QuadMembers.Add(NewPgMember)
                    End If
                End If

                .Symmetry = PanelTypeTL
                .Symm = PanelTypeBY
                .MultFactor = 2

                ' When either end has x > 0 and y < 0, a clone is added with x negated.
                If (-(.StartNode.x) < 0 And .StartNode.y < 0) _
                    Or (-(.EndNode.x) < 0 And .EndNode.y < 0) Then
                    Dim NewPgMember As Pat_Member = .Clone(False)
                    NewPgMember.StartNode.x = -(.StartNode.x)
                    NewPgMember.StartNode.y = .StartNode.y
                    NewPgMember.StartNode.Name = FindNodeName(NewPgMember.StartNode.x, NewPgMember.StartNode.y, NewPgMember.StartNode.z)
                    NewPgMember.EndNode.x = -.EndNode.x
                    NewPgMember.EndNode.y = .EndNode.y
                    NewPgMember.EndNode.Name = FindNodeName(NewPgMember.EndNode.x, NewPgMember.EndNode.y, NewPgMember.EndNode.z)
                    If blnAddtoQuadSubmember Then
                        QuadSubMembers.Add(NewPgMember)
                    Else
                        QuadMembers.Add(NewPgMember)
                    End If
                End If

            ' TD gives factor 2 and tests three quadrants in order, adding at most one clone. The
            ' first is x > 0 and y > 0, which negates both coordinates. The next is x > 0 and y <
            ' 0, which negates x. The last is x < 0 and y > 0, which negates y.
            ElseIf .Symmetry = PanelTypeTD Then

                .Symm = PanelTypeorg
                .MultFactor = 2

                If (-(.StartNode.x) < 0 And -(.StartNode.y) < 0) Or
                   (-(.EndNode.x) < 0 And -(.EndNode.y) < 0) Then
                    Dim NewPgMember As Pat_Member = .Clone(False)
                    NewPgMember.StartNode.x = -(.StartNode.x)
                    NewPgMember.StartNode.y = -(.StartNode.y)
                    NewPgMember.StartNode.Name = FindNodeName(-.StartNode.x, -.StartNode.y, .StartNode.z)
                    NewPgMember.EndNode.x = -.EndNode.x
                    NewPgMember.EndNode.y = -.EndNode.y
                    NewPgMember.EndNode.Name = FindNodeName(-.EndNode.x, -.EndNode.y, .EndNode.z)
                    If blnAddtoQuadSubmember Then
                        QuadSubMembers.Add(NewPgMember)
                    Else
                        QuadMembers.Add(NewPgMember)
                    End If

                ElseIf (-(.StartNode.x) < 0 And .StartNode.y < 0) Or
                      (-(.EndNode.x) < 0 And .EndNode.y < 0) Then
                    Dim NewPgMember As Pat_Member = .Clone(False)
                    NewPgMember.StartNode.x = -(.StartNode.x)
                    NewPgMember.StartNode.y = .StartNode.y
                    NewPgMember.StartNode.Name = FindNodeName(-.StartNode.x, .StartNode.y, .StartNode.z)
                    NewPgMember.EndNode.x = -.EndNode.x
                    NewPgMember.EndNode.y = .EndNode.y
                    NewPgMember.EndNode.Name = FindNodeName(-.EndNode.x, .EndNode.y, .EndNode.z)
                    If blnAddtoQuadSubmember Then
                        QuadSubMembers.Add(NewPgMember)
                    Else
                        QuadMembers.Add(NewPgMember)
                    End If
                ElseIf (.StartNode.x < 0 And -(.StartNode.y) < 0) _
                    Or (.EndNode.x < 0 And -(.EndNode.y) < 0) Then
                    Dim NewPgMember As Pat_Member = .Clone(False)
                    NewPgMember.StartNode.x = .StartNode.x
                    NewPgMember.StartNode.y = -(.StartNode.y)
                    NewPgMember.StartNode.Name = FindNodeName(.StartNode.x, -.StartNode.y, .StartNode.z)
                    NewPgMember.EndNode.x = .EndNode.x
                    NewPgMember.EndNode.y = -.EndNode.y
                    NewPgMember.EndNode.Name = FindNodeName(.EndNode.x, -.EndNode.y, .EndNode.z)
                    If blnAddtoQuadSubmember Then
                        QuadSubMembers.Add(NewPgMember)
                    Else
                        QuadMembers.Add(NewPgMember)
                    End If
                End If

            ElseIf .Symmetry = PanelTypeLeft Then

                .Symm = PanelTypeorg
                .MultFactor = 1

                ' When either end has x < 0 and y > 0, a clone is added with y negated.
                If (.StartNode.x < 0 And -(.StartNode.y) < 0) Or
                    (.EndNode.x < 0 And -(.EndNode.y) < 0) Then
                    Dim NewPgMember As Pat_Member = .Clone(False)
                    NewPgMember.StartNode.x = .StartNode.x
                    NewPgMember.StartNode.y = -(.StartNode.y)
                    NewPgMember.StartNode.Name = FindNodeName(.StartNode.x, -(.StartNode.y), .StartNode.z)
                    NewPgMember.EndNode.x = .EndNode.x
                    NewPgMember.EndNode.y = -(.EndNode.y)
                    NewPgMember.EndNode.Name = FindNodeName(.EndNode.x, -(.EndNode.y), .EndNode.z)
                    If blnAddtoQuadSubmember Then
                        QuadSubMembers.Add(NewPgMember)
                    Else
                        QuadMembers.Add(NewPgMember)
                    End If
                End If

            ElseIf .Symmetry = PanelTypeTL Then

                .Symm = PanelTypeBY
                .MultFactor = 2

                ' When either end has x > 0 and y < 0, a clone is added with x negated.
                If (-(.StartNode.x) < 0 And .StartNode.y < 0) Or
                      (-(.EndNode.x) < 0 And .EndNode.y < 0) Then
                    Dim NewPgMember As Pat_Member = .Clone(False)
                    NewPgMember.StartNode.x = -(.StartNode.x)
                    NewPgMember.StartNode.y = .StartNode.y
                    NewPgMember.StartNode.Name = FindNodeName(-.StartNode.x, .StartNode.y, .StartNode.z)
                    NewPgMember.EndNode.x = -.EndNode.x
                    NewPgMember.EndNode.y = .EndNode.y
                    NewPgMember.EndNode.Name = FindNodeName(-.EndNode.x, .EndNode.y, .EndNode.z)
                    If blnAddtoQuadSubmember Then
                        QuadSubMembers.Add(NewPgMember)
                    Else
                        QuadMembers.Add(NewPgMember)
                    End If

                End If

            ElseIf .Symmetry = PanelTypeBot Then

                .Symm = PanelTypeBY
                ' Factor 3. When either end has x > 0 and y > 0, a clone is added with both
                ' coordinates negated.
                .MultFactor = 3

                If (-(.StartNode.x) < 0 And -(.StartNode.y) < 0) Or
                    (-.EndNode.x < 0 And -.EndNode.y < 0) Then
                    Dim NewPgMember As Pat_Member = .Clone(False)
                    NewPgMember.StartNode.x = -(.StartNode.x)
                    NewPgMember.StartNode.y = -(.StartNode.y)
                    NewPgMember.StartNode.Name = FindNodeName(-.StartNode.x, -.StartNode.y, .StartNode.z)
                    NewPgMember.EndNode.x = -.EndNode.x
                    NewPgMember.EndNode.y = -.EndNode.y
                    NewPgMember.EndNode.Name = FindNodeName(-.EndNode.x, -.EndNode.y, .EndNode.z)
                    If blnAddtoQuadSubmember Then
                        QuadSubMembers.Add(NewPgMember)
                    Else
                        QuadMembers.Add(NewPgMember)
                    End If
                End If

            ' Only the code and factor are set here, and no clone is added. A Symmetry value
            ' matching no branch leaves the member unchanged.
            ElseIf .Symmetry = PanelTypeOrigin Then
                .Symm = PanelTypeBY
                .MultFactor = 1
            End If
        End With

    End Sub

    ''' <summary>
    ''' A null or ghost node counts as outside. Any other node is wrapped as a Point3 and tested
    ''' with IsPointOnLine against inp_str.
    ''' </summary>
    Private Function IsNodeInPanel(ByVal Node As Pat_Node, ByVal inp_str As String) As Boolean

        If Node Is Nothing OrElse Node.IsGhost Then Return False
        Return IsPointOnLine(New Point3(Node, 1D), inp_str)
    End Function

#End Region

End Class
