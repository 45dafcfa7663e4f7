' Holds the fixed outcome of a member topology operation: whether it succeeded, why it failed, the
' operation group it belongs to, and four member lists (added, removed, changed, unchanged). The
' constructor is the only place these values are set. It turns missing text into
' StringExtensions.EMPTY and missing sequences into empty lists, so callers can read every member
' without Nothing checks. Unchanged members are read through GetUnchangedMembers rather than
' through a property.
Imports AlreTor

Namespace MemberTopology
    Friend NotInheritable Class MemberChangeSet
        Private _AddedMembers As IReadOnlyList(Of Pat_IFC_Member)
        Friend ReadOnly Property AddedMembers As IReadOnlyList(Of Pat_IFC_Member)
            Get
                Return Me._AddedMembers
            End Get
        End Property

        Private _RemovedMembers As IReadOnlyList(Of Pat_IFC_Member)
        Friend ReadOnly Property RemovedMembers As IReadOnlyList(Of Pat_IFC_Member)
            Get
                Return Me._RemovedMembers
            End Get
        End Property

        Private _ChangedMembers As IReadOnlyList(Of Pat_IFC_Member)
        Friend ReadOnly Property ChangedMembers As IReadOnlyList(Of Pat_IFC_Member)
            Get
                Return Me._ChangedMembers
            End Get
        End Property

        Private _FailureReason As String
        Friend ReadOnly Property FailureReason As String
            Get
                Return Me._FailureReason
            End Get
        End Property

        Private _OperationGroupID As String
        Friend ReadOnly Property OperationGroupID As String
            Get
                Return Me._OperationGroupID
            End Get
        End Property

        Private _Succeeded As Boolean
        Friend ReadOnly Property Succeeded As Boolean
            Get
                Return Me._Succeeded
            End Get
        End Property

        ''' <summary>
        ''' ChangedMembers is optional and defaults to Nothing, which becomes an empty list, so
        ''' callers that only track added, removed and unchanged members can leave it out.
        ''' </summary>
        Friend Sub New(_Succeeded As Boolean, _FailureReason As String, _OperationGroupID As String,
                        _AddedMembers As IEnumerable(Of Pat_IFC_Member), _RemovedMembers As IEnumerable(Of Pat_IFC_Member), _UnchangedMembers As IEnumerable(Of Pat_IFC_Member),
                        Optional _ChangedMembers As IEnumerable(Of Pat_IFC_Member) = Nothing)
            Me._Succeeded = _Succeeded
            Me._FailureReason = If(_FailureReason, StringExtensions.EMPTY)
            Me._OperationGroupID = If(_OperationGroupID, StringExtensions.EMPTY)
            ' Each list drops Nothing entries and is copied with ToList before wrapping, so later
            ' changes to the caller's sequence do not show here; for example, three inputs with
            ' one Nothing yield a list of two.
            Me._AddedMembers = If(_AddedMembers, Enumerable.Empty(Of Pat_IFC_Member)).Where(Function(Y) Y IsNot Nothing).ToList.AsReadOnly
            Me._RemovedMembers = If(_RemovedMembers, Enumerable.Empty(Of Pat_IFC_Member)).Where(Function(Y) Y IsNot Nothing).ToList.AsReadOnly
            Me._UnchangedMembers = If(_UnchangedMembers, Enumerable.Empty(Of Pat_IFC_Member)).Where(Function(Y) Y IsNot Nothing).ToList.AsReadOnly
            Me._ChangedMembers = If(_ChangedMembers, Enumerable.Empty(Of Pat_IFC_Member)).Where(Function(Y) Y IsNot Nothing).ToList.AsReadOnly
        End Sub

        ''' <summary>
        ''' Unlike the other backing fields, this one is declared ReadOnly, so only the constructor
        ''' can assign it.
        ''' </summary>
        Private ReadOnly _UnchangedMembers As IReadOnlyList(Of Pat_IFC_Member)
        Friend Function GetUnchangedMembers() As IReadOnlyList(Of Pat_IFC_Member)
            Return Me._UnchangedMembers
        End Function
    End Class
End Namespace
