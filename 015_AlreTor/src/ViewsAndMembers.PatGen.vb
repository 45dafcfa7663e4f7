' Members of Pat_View and Pat_Member that PatGen (004) reads.

''' <summary>Whether a view is a framing view: its nodes may not be deleted (004 MainPWindow.DeleteNodes).</summary>
Public Enum FramingMemberEnum
    No = 0
    Yes
End Enum

Partial Public Class Pat_View
    ''' <summary>
    ''' A view left out of the non-view-member check: a default view, as the other checks of the
    ''' same kind (ApplyViewChanges, Pat_PanelValidator) leave out IsDefault views.
    ''' </summary>
    Public ReadOnly Property NotInView As Boolean
        Get
            Return IsDefault
        End Get
    End Property

    ''' <summary>A view that counts in the non-view-member check: the other side of NotInView.</summary>
    Public ReadOnly Property IsActive As Boolean
        Get
            Return Not NotInView
        End Get
    End Property

    ''' <summary>A view defined on the panel's own nodes (not a default view): its nodes may not be deleted.</summary>
    Public ReadOnly Property FramingMember As FramingMemberEnum
        Get
            Return If(IsDefault, FramingMemberEnum.No, FramingMemberEnum.Yes)
        End Get
    End Property
End Class

Partial Public Class Pat_Member
    ''' <summary>Chain neighbours of the member (the member it starts from and the one it runs to).</summary>
    Public Property IsFrom As Pat_Member
    Public Property MemberTo As Pat_Member

    ''' <summary>
    ''' For a mirrored copy (IsSymmetrySide), the MemberNum of the member it was mirrored from: the
    ''' panel names the X, Y and XY copies by adding S_A_P, S_Mem_Y_P or S_Mem_XY_M to that number.
    ''' Nothing for a member that is no mirrored copy.
    ''' </summary>
    Public ReadOnly Property MemberNumOnOtherSide As String
        Get
            If Not IsSymmetrySide OrElse MemberNum Is Nothing Then Return Nothing
            For Each suffix In MirrorSuffixes
                If suffix.Length > 0 AndAlso MemberNum.EndsWith(suffix, StringComparison.Ordinal) Then
                    Return MemberNum.Substring(0, MemberNum.Length - suffix.Length)
                End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' MemberNum of a mirrored copy of this member, as the panel names it: c = -1 the X mirror
    ''' (x negated), 1 the Y mirror, 2 the XY mirror. Nothing for any other c. The caller looks the
    ''' number up and skips it when the panel has no such copy.
    ''' </summary>
    Public Function PG_NumP1x(a As Integer, b As Integer, c As Integer) As String
        If MemberNum Is Nothing Then Return Nothing
        Select Case c
            Case -1 : Return MemberNum & S_A_P
            Case 1 : Return MemberNum & S_Mem_Y_P
            Case 2 : Return MemberNum & S_Mem_XY_M
            Case Else : Return Nothing
        End Select
    End Function

    Private Shared ReadOnly MirrorSuffixes As String() = {S_Mem_XY_M, S_Mem_Y_P, S_A_P}
End Class
