''' <summary>
''' Represents the outcome of validating a panel geometry.
''' </summary>
''' <remarks>
''' Expose separate error and warning collections so callers can decide how to surface each set of messages.
''' </remarks>
Public NotInheritable Class PatGenPanelValidationResult
    ''' <summary>
    ''' Read-only wrapper over the error list passed to the constructor. Each Validate call builds
    ''' fresh lists, so a result never shares its messages with another result.
    ''' </summary>
    Private ReadOnly _errors As IReadOnlyList(Of String)
    Private ReadOnly _warnings As IReadOnlyList(Of String)

    ''' <summary>
    ''' Creates a new validation result from the supplied message buffers.
    ''' </summary>
    ''' <param name="_ErrorMessages">Collection of error strings, exposed as a read-only view.</param>
    ''' <param name="_WarningMessages">Collection of warning strings, exposed as a read-only view.</param>
    Friend Sub New(ByVal _ErrorMessages As List(Of String), ByVal _WarningMessages As List(Of String))
        ' AsReadOnly wraps the caller's list rather than copying it. Anything added to that list
        ' afterwards still shows through ErrorMessages and WarningMessages.
        _errors = _ErrorMessages.AsReadOnly()
        _warnings = _WarningMessages.AsReadOnly()
    End Sub

    ''' <summary>
    ''' Error messages detected during validation.
    ''' </summary>
    Public ReadOnly Property ErrorMessages As IReadOnlyList(Of String)
        Get
            Return _errors
        End Get
    End Property

    ''' <summary>
    ''' Warning messages detected during validation.
    ''' </summary>
    Public ReadOnly Property WarningMessages As IReadOnlyList(Of String)
        Get
            Return _warnings
        End Get
    End Property

    ''' <summary>
    ''' Indicates whether at least one error was detected.
    ''' </summary>
    Public ReadOnly Property HasErrors As Boolean
        Get
            ' Only errors are counted here. Warnings from the surface policy never make HasErrors
            ' true, so callers can block on errors and merely report warnings.
            Return _errors.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Indicates whether at least one warning was detected.
    ''' </summary>
    Public ReadOnly Property HasWarnings As Boolean
        Get
            Return _warnings.Count > 0
        End Get
    End Property
End Class

''' <summary>
''' Validates panel geometry.
''' </summary>
Public NotInheritable Class PatGenPanelValidator
    ''' <summary>
    ''' The private constructor stops instances from being made. Every member is Shared and is
    ''' called on the class itself.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Performs geometry checks on the supplied panel and returns separate error and warning message collections.
    ''' </summary>
    ''' <param name="_Panel">Panel to validate.</param>
    ''' <param name="_ArmInvert">Same flags as accepted by <see cref="Pat_Panel.DuplicateViewCheck"/>.</param>
    ''' <param name="IncludeSurfaceWarnings">Include member surface mismatch warnings when <c>True</c> (default).</param>
    Public Shared Function Validate(ByVal _Panel As Pat_Panel, Optional ByVal _ArmInvert As Boolean? = False, Optional ByVal IncludeSurfaceWarnings As Boolean = True) As PatGenPanelValidationResult
        ' The panel is required. The other arguments have defaults, and _ArmInvert is passed
        ' unchanged to the view and surface helpers.
        If _Panel Is Nothing Then
            Throw New ArgumentNullException(NameOf(_Panel))
        End If

        Dim errorMessages As New List(Of String)()
        Dim warningMessages As New List(Of String)()

        ' Sub-member mode is chosen whenever AllSubMembers holds at least one item. In that mode,
        ' the per-member checks use only sub-members that are not on the symmetry side, while the
        ' all-members checks cover every sub-member.
        Dim useSubMembers As Boolean = _Panel.AllSubMembers IsNot Nothing AndAlso _Panel.AllSubMembers.Any()
        Dim memberListForValidation = If(useSubMembers, _Panel.AllSubMembers.Where(Function(c) Not c.IsSymmetrySide).ToList(), _Panel.Members)
        Dim fullMemberList = If(useSubMembers, _Panel.AllSubMembers, _Panel.AllMembers)

        'Set aside for checking
        For Each nd In _Panel.AllNodes
            nd.DuplicateCheck = False
        Next
        ' DuplicateCheck is cleared on every node and member before any check runs, so only
        ' problems found in this call leave a flag set. Distinct stops a member that appears in
        ' both lists from being visited twice.
        For Each mem In _Panel.AllMembers.Concat(fullMemberList).Distinct()
            mem.DuplicateCheck = False
        Next

        'Node compliance check
        For cnt = 0 To _Panel.AllNodes.Count - 1
            With _Panel.AllNodes(cnt)
                ' Zero-dimension checks run only on base nodes, because mirrored copies would
                ' repeat the same finding. An XY node at (0, 5) fails the x test once. At (0, 0)
                ' it fails both tests and gets two identical messages.
                If Not .SymmetrySide Then
                    'Zero thickness check
                    If .Symmetry = SymmetryXY OrElse .Symmetry = SymmetryX Then
                        If .x = 0 Then
                            errorMessages.Add("Node " & .Name & " contains a zero dimension value.")
                            .DuplicateCheck = True
                        End If
                    End If
                    If .Symmetry = SymmetryXY OrElse .Symmetry = SymmetryY Then
                        If .y = 0 Then
                            errorMessages.Add("Node " & .Name & " contains a zero dimension value.")
                            .DuplicateCheck = True
                        End If
                    End If
                    'Full center node check
                    If .Symmetry = SymmetryFull AndAlso .x = 0 AndAlso .y = 0 Then
                        errorMessages.Add("Node " & .Name & " contains a zero dimension value.")
                        .DuplicateCheck = True
                    End If
                End If
                ' In sub-member mode, a node is orphaned when no sub-member uses it as start or
                ' end node, matched by reference. Otherwise the node's own OrphanFlag decides, and
                ' any value below 1 means it is unused.
                Dim OrphanNode As Boolean = If(useSubMembers, Not fullMemberList.Any(Function(m) ReferenceEquals(m.StartNode, _Panel.AllNodes(cnt)) OrElse ReferenceEquals(m.EndNode, _Panel.AllNodes(cnt))), .OrphanFlag < 1)

                ' Ghost nodes are allowed to have no members, so they are never reported as
                ' orphaned.
                If Not .IsGhost Then
                    If OrphanNode = True Then
                        errorMessages.Add("Orphaned node " & .Name)
                        .DuplicateCheck = True
                    End If
                End If
                ' Each node is compared with every node in the list, itself included. The name
                ' test skips the self-match, so a pair of coincident nodes is reported once from
                ' each side, within a tolerance of 0.00002.
                For countb = 0 To _Panel.AllNodes.Count - 1
                    If _Panel.AllNodes(cnt).IsEqual(_Panel.AllNodes(countb), 0.00002D) AndAlso .Name <> _Panel.AllNodes(countb).Name Then
                        errorMessages.Add("Duplicate node " & .Name & ": " & _Panel.AllNodes(countb).Name)
                        .DuplicateCheck = True
                    End If
                Next
            End With
        Next

        'Member checks
        For cnt = 0 To memberListForValidation.Count - 1
            With memberListForValidation(cnt)
                ' An empty effective-length type counts as a missing connector tag. This check
                ' runs before the geometry checks, and the member still goes through them.
                If .PG_EffecLenType = "" Then
                    errorMessages.Add("Missing Connector tag on member " & .MemberNum)
                    .DuplicateCheck = True
                End If

                'Ghost check
                If .StartNode IsNot Nothing AndAlso .StartNode.IsGhost Then
                    errorMessages.Add("Member " & .MemberNum & " contains ghost node " & .StartNode.Name)
                    .DuplicateCheck = True
                End If
                If .EndNode IsNot Nothing AndAlso .EndNode.IsGhost Then
                    errorMessages.Add("Member " & .MemberNum & " contains ghost node " & .EndNode.Name)
                    .DuplicateCheck = True
                End If

                'Symmetry across nodes check
                Dim NID = GetBaseNodeSymmetry(_Panel, .StartNode)
                If Not IsSymmetryCompatible(NID, .Symmetry, .StartNode.x, .StartNode.y) Then
                    ' When the member has no symmetry, the wording changes to say an exposed
                    ' member is attached to a mirrored node. Otherwise a generic incompatibility
                    ' message names the end that failed.
                    If .Symmetry = SymmetryNone Then
                        errorMessages.Add(String.Format("Exposed member {0} is tied to mirrored node {1}.", .MemberNum, .StartNode.Name))
                    Else
                        errorMessages.Add("Member " & .MemberNum & " has an incompatible Symmetry across it's Start Node " & .StartNode.Name)
                    End If
                End If

                NID = GetBaseNodeSymmetry(_Panel, .EndNode)
                If Not IsSymmetryCompatible(NID, .Symmetry, .EndNode.x, .EndNode.y) Then
                    If .Symmetry = SymmetryNone Then
                        errorMessages.Add(String.Format("Exposed member {0} is tied to mirrored node {1}.", .MemberNum, .EndNode.Name))
                    Else
                        errorMessages.Add("Member " & .MemberNum & " has an incompatible Symmetry across it's End Node " & .EndNode.Name)
                    End If
                End If

                'Member Group / Class Violations
                If Not useSubMembers Then
                    For countb = 0 To memberListForValidation.Count - 1
                        If .GroupNum = memberListForValidation(countb).GroupNum AndAlso .MClass <> memberListForValidation(countb).MClass Then
                            errorMessages.Add(String.Format("Member in Group {0} has a different class type {1} from its counterpart member(s) {2} {3}", .MemberNum, .MClass, memberListForValidation(countb).MemberNum, memberListForValidation(countb).MClass))
                        End If
                    Next
                End If
            End With
        Next

        ' This uses the same test as the useSubMembers flag above. Sub-members carry no group
        ' comparison of their own, so groups are checked on the parent members.
        If _Panel.AllSubMembers IsNot Nothing AndAlso _Panel.AllSubMembers.Any() Then
            For cnt = 0 To _Panel.Members.Count - 1
                With _Panel.Members(cnt)
                    'intra panel member group class violations
                    For countb = 0 To _Panel.Members.Count - 1
                        If .GroupNum = _Panel.Members(countb).GroupNum AndAlso .MClass <> _Panel.Members(countb).MClass Then
                            errorMessages.Add(String.Format("Member in Group {0} has a different class type {1} from its counterpart member(s) {2} {3}", .MemberNum, .MClass, _Panel.Members(countb).MemberNum, _Panel.Members(countb).MClass))
                        End If
                    Next
                End With
            Next
        End If

        ' Unlike the checks above, this loop walks the full member list, including symmetry-side
        ' members, for the duplicate and clash checks. The orientation checks inside still skip
        ' symmetry-side members.
        For cnt = 0 To fullMemberList.Count - 1
            With fullMemberList(cnt)

                'Symmetry and linear segment orientation compliance
                If Not .IsSymmetrySide Then
                    If .Symmetry = SymmetryXY OrElse .Symmetry = SymmetryX Then
                        ' AndAlso binds tighter than OrElse, so either test can fail the member.
                        ' In the first, the end mirrors the start across x = 0; for example, (3,
                        ' 1, 0) to (-3, 1, 0) fails. In the second, both ends lie on x = 0.
                        If .StartNode.x = -.EndNode.x AndAlso .StartNode.y = .EndNode.y AndAlso .StartNode.z = .EndNode.z _
                            OrElse .StartNode.x = 0 AndAlso .EndNode.x = 0 Then
                            errorMessages.Add("Linear segment " & .MemberNum & " contains a zero dimension value.")
                            .DuplicateCheck = True
                        End If
                    End If
                    If .Symmetry = SymmetryXY OrElse .Symmetry = SymmetryY Then
                        ' This is the same test as the X check, applied to y. Both ends on y = 0,
                        ' or an end that is the y-mirror of the start with equal x and z, both
                        ' fail.
                        If .StartNode.x = .EndNode.x AndAlso .StartNode.y = -.EndNode.y AndAlso .StartNode.z = .EndNode.z _
                            OrElse .StartNode.y = 0 AndAlso .EndNode.y = 0 Then
                            errorMessages.Add("Linear segment " & .MemberNum & " contains a zero dimension value.")
                            .DuplicateCheck = True
                        End If
                    End If

                    ' For XY symmetry, a segment whose end is its start reflected through both
                    ' axes also fails. For example, (2, 3, 0) to (-2, -3, 0) fails.
                    If .Symmetry = SymmetryXY AndAlso .StartNode.x = -.EndNode.x AndAlso .StartNode.y = -.EndNode.y _
                        AndAlso .StartNode.z = .EndNode.z Then
                        errorMessages.Add("Linear segment " & .MemberNum & " contains a zero dimension value.")
                        .DuplicateCheck = True
                    End If
                End If

                'Incorrect Linear Duplicate
                For cntb = 0 To fullMemberList.Count - 1
                    ' Segments are matched by node names in either direction, and the MemberNum
                    ' test skips the member itself. So A–B and B–A with different numbers are
                    ' duplicates, and each reports the other.
                    If .MemberNum <> fullMemberList(cntb).MemberNum _
                        AndAlso ((.StartNode.Name = fullMemberList(cntb).StartNode.Name AndAlso .EndNode.Name = fullMemberList(cntb).EndNode.Name) _
                        OrElse (.StartNode.Name = fullMemberList(cntb).EndNode.Name AndAlso .EndNode.Name = fullMemberList(cntb).StartNode.Name)) Then
                        errorMessages.Add(String.Format("Duplicate linear segment {0} runs equal to {1}.", .MemberNum, fullMemberList(cntb).MemberNum))
                        .DuplicateCheck = True
                    End If
                Next
                'Node clash check
                Dim mlen As Decimal = Math.Sqrt((.StartNode.x - .EndNode.x) ^ 2 + (.StartNode.y - .EndNode.y) ^ 2 + (.StartNode.z - .EndNode.z) ^ 2)

                ' A node lies on the segment when its distances to the two ends add up to the
                ' member length. For example, with ends (0, 0, 0) and (4, 0, 0), a node at (1, 0,
                ' 0) gives 1 + 3 = 4 and clashes. Nodes that coincide with an end, and ghost
                ' nodes, are skipped.
                For Each nd In _Panel.AllNodes
                    If nd.IsGhost Then Continue For
                    If nd.IsEqual(.StartNode, 0.00002D) OrElse nd.IsEqual(.EndNode, 0.00002D) Then Continue For
                    Dim l1 As Decimal = Math.Sqrt((.StartNode.x - nd.x) ^ 2 + (.StartNode.y - nd.y) ^ 2 + (.StartNode.z - nd.z) ^ 2)
                    Dim l2 As Decimal = Math.Sqrt((.EndNode.x - nd.x) ^ 2 + (.EndNode.y - nd.y) ^ 2 + (.EndNode.z - nd.z) ^ 2)
                    If Pat_Math.EqualApprox(mlen, l1 + l2, 0.00002D) Then errorMessages.Add("Node " & nd.Name & " is clashing with Member " & .MemberNum)
                Next
            End With
        Next

        'Duplicate check
        For Each view In _Panel.Views.Where(Function(v) Not v.IsDefault)
            ' A non-empty string from DuplicateViewCheck is a problem. Default views are never
            ' checked, and each message is prefixed with the view's SNum.
            Dim result = _Panel.DuplicateViewCheck(view, _ArmInvert)
            If result <> "" Then errorMessages.Add("View " & view.SNum & ": " & result)
        Next

        'Surface check for members
        'Any member with an internal surface but no corresponding view will throw up an error.
        For cnt = 0 To memberListForValidation.Count - 1
            With memberListForValidation(cnt)
                ' MemberCount counts the non-default views tried before the first one that accepts
                ' the member. If it reaches the total, no view matched. With no non-default views
                ' at all, the count is 0 against a total of 0, so an internal member is always
                ' reported.
                If .Surface = SurfaceIntern Then
                    Dim MemberCount As Integer = 0
                    For Each vw In _Panel.Views.Where(Function(c) Not c.IsDefault)
                        If vw.MemberViewCheck(.StartNode, .EndNode) = True Then
                            Exit For
                        End If
                        MemberCount += 1
                    Next
                    If MemberCount = _Panel.Views.Where(Function(c) Not c.IsDefault).Count Then
                        errorMessages.Add("Member " & .MemberNum & " has an Internal Surface enabled with no View.")
                        .DuplicateCheck = True
                    End If
                End If
            End With
        Next

        ' These surface mismatches are added as warnings only, so they never affect HasErrors.
        ' Pass False to skip them when only blocking errors are needed.
        If IncludeSurfaceWarnings Then
            warningMessages.AddRange(ValidateMemberSurfaces(_Panel, _ArmInvert))
        End If

        Return New PatGenPanelValidationResult(errorMessages, warningMessages)
    End Function

    ''' <summary>
    ''' Validates the surface of every planar member against the shared surface policy.
    ''' </summary>
    ''' <param name="_Panel">Panel to validate.</param>
    ''' <param name="_ArmInvert">Passed to <see cref="Pat_Panel.GetMemberMidpointSurface"/>.</param>
    ''' <returns>Warning messages for any mismatches; empty when all surfaces agree.</returns>
    Public Shared Function ValidateMemberSurfaces(ByVal _Panel As Pat_Panel, Optional ByVal _ArmInvert As Boolean? = False) As IReadOnlyList(Of String)
        If _Panel Is Nothing Then
            Throw New ArgumentNullException(NameOf(_Panel))
        End If

        Dim warningMessages As New List(Of String)()
        ' Until the panel says its surface geometry is ready, no midpoint surfaces can be
        ' compared, so an empty list is returned rather than false warnings.
        If Not _Panel.IsSurfaceGeometryReady Then Return warningMessages.AsReadOnly()

        Dim membersToValidate As List(Of Pat_Member) = If(
            _Panel.AllSubMembers IsNot Nothing AndAlso _Panel.AllSubMembers.Any(),
            _Panel.AllSubMembers,
            _Panel.Members)

        ' Null members, symmetry-side members, and repeated references are dropped. Members with a
        ' missing or ghost end node are also skipped, since no midpoint surface can be worked out
        ' for them.
        For Each mem In membersToValidate.Where(Function(c) c IsNot Nothing AndAlso Not c.IsSymmetrySide).Distinct()
            If mem.StartNode Is Nothing OrElse mem.EndNode Is Nothing Then Continue For
            If mem.StartNode.IsGhost OrElse mem.EndNode.IsGhost Then Continue For

            ' A null surface is treated as an empty string, and surrounding spaces are trimmed.
            ' All comparisons here ignore case, unlike the plain equality used in Validate.
            Dim currentSurface As String = If(mem.Surface, "").Trim()
            If String.Equals(currentSurface, SurfaceIntern, StringComparison.OrdinalIgnoreCase) Then
                ' An internal surface that a non-default view accepts is taken as correct, and no
                ' policy check is done. An internal member with no matching view goes on to the
                ' policy comparison.
                If _Panel.Views.Any(Function(c) Not c.IsDefault AndAlso c.MemberViewCheck(mem.StartNode, mem.EndNode)) Then Continue For
            End If

            Dim midpointSurface As String = _Panel.GetMemberMidpointSurface(mem.StartNode, mem.EndNode, _ArmInvert)
            ' The expected surface depends on both the panel type and the surface found at the
            ' member's midpoint, so the same midpoint can expect different surfaces on different
            ' panel types.
            Dim expectedSurface As String = PatGenMemberSurfacePolicy.GetExpectedSurface(
                _Panel.PanelType,
                midpointSurface)

            If Not String.Equals(currentSurface, expectedSurface, StringComparison.OrdinalIgnoreCase) Then
                warningMessages.Add(String.Format("Member {0} has surface '{1}' (expected '{2}').",
                                                  mem.MemberNum,
                                                  currentSurface,
                                                  expectedSurface))
            End If
        Next

        Return warningMessages.AsReadOnly()
    End Function

    Public Shared Function GetBaseNodeSymmetry(ByVal _Panel As Pat_Panel, ByVal _Node As Pat_Node) As String
        ' A null node gives an empty string, and so does a null symmetry at any step. A null panel
        ' falls back to the node's own symmetry.
        If _Node Is Nothing Then Return ""
        If _Panel Is Nothing Then Return If(_Node.Symmetry, "")

        ' The first base node with the same NID is preferred. If there is none, any node with that
        ' NID is used, and the node's own value is the last resort.
        Dim baseNode = _Panel.AllNodes.FirstOrDefault(Function(c) c.NID = _Node.NID AndAlso Not c.SymmetrySide)
        If baseNode Is Nothing Then baseNode = _Panel.AllNodes.FirstOrDefault(Function(c) c.NID = _Node.NID)
        If baseNode IsNot Nothing Then Return If(baseNode.Symmetry, "")

        Return If(_Node.Symmetry, "")
    End Function

    Public Shared Function IsSymmetryCompatible(ByVal _NodeSymmetry As String, ByVal _MemberSymmetry As String, ByVal _X As Decimal, ByVal _Y As Decimal) As Boolean
        Dim nodeSymmetry As String = If(_NodeSymmetry, "")
        Dim memberSymmetry As String = If(_MemberSymmetry, "")

        ' Identical strings always match, including two empty strings. The remaining rules let a
        ' member span nodes of a wider symmetry, where the coordinates allow it.
        If String.Equals(nodeSymmetry, memberSymmetry, StringComparison.Ordinal) Then Return True

        ' Some rules depend on position. A member with X symmetry accepts a Y or Full node only
        ' when x is 0. For example, with an X member on a Y node, x = 0 returns True and x = 2
        ' returns False. An XY member accepts a Full node only at (0, 0).
        If (memberSymmetry = SymmetryFull AndAlso (nodeSymmetry = SymmetryX OrElse nodeSymmetry = SymmetryY OrElse nodeSymmetry = SymmetryXY)) _
            OrElse (memberSymmetry = SymmetryX AndAlso (nodeSymmetry = SymmetryXY OrElse ((nodeSymmetry = SymmetryY OrElse nodeSymmetry = SymmetryFull) AndAlso _X = 0))) _
            OrElse (memberSymmetry = SymmetryY AndAlso (nodeSymmetry = SymmetryXY OrElse ((nodeSymmetry = SymmetryX OrElse nodeSymmetry = SymmetryFull) AndAlso _Y = 0))) _
            OrElse (memberSymmetry = SymmetryNone AndAlso nodeSymmetry = SymmetryXY) _
            OrElse (memberSymmetry = SymmetryXY AndAlso ((nodeSymmetry = SymmetryY AndAlso _X = 0) OrElse (nodeSymmetry = SymmetryX AndAlso _Y = 0) OrElse (nodeSymmetry = SymmetryFull AndAlso _X = 0 AndAlso _Y = 0))) Then Return True

        Return False
    End Function

End Class
