' Bundles the result of a renumbering: one integer-to-integer map for members, one for groups, and
' a list of group numbers. It also reports whether any number maps to a different one.
Namespace Grouping
Friend NotInheritable Class MemberGroupMap
    Inherits Object

#Region "Constructor"

    ''' <summary>
    ''' Stores the given collections by reference without copying them, so later edits by the caller
    ''' show through the properties.
    ''' </summary>
    Friend Sub New(ByVal memberMap As Dictionary(Of Integer, Integer),
                   ByVal groupMap As Dictionary(Of Integer, Integer),
                   ByVal orderedGroupNumbers As List(Of Integer))
        Me.m_memberMap = memberMap
        Me.m_groupMap = groupMap
        Me.m_orderedGroupNumbers = orderedGroupNumbers
    End Sub

#End Region

#Region "Properties"

    Friend ReadOnly Property MemberMap() As Dictionary(Of Integer, Integer)
        Get
            Return Me.m_memberMap
        End Get
    End Property

    Friend ReadOnly Property GroupMap() As Dictionary(Of Integer, Integer)
        Get
            Return Me.m_groupMap
        End Get
    End Property

    Friend ReadOnly Property OrderedGroupNumbers() As List(Of Integer)
        Get
            Return Me.m_orderedGroupNumbers
        End Get
    End Property

    ''' <summary>
    ''' Empty maps count as unchanged. For example, a map {3→3} gives False, while {3→4} gives True.
    ''' </summary>
    Friend ReadOnly Property HasChanges() As Boolean
        Get
            'A renumbering doesn't have changes if all the numbers are mapped
            'to themselves.
            If Me.MemberMap.Any(Function(ByVal pair As KeyValuePair(Of Integer, Integer)) pair.Key <> pair.Value) Then
                Return True
            ElseIf Me.GroupMap.Any(Function(pair As KeyValuePair(Of Integer, Integer)) pair.Key <> pair.Value) Then
                ' This branch is reached only when every member number maps to itself, so the
                ' group map alone can still flag a change.
                Return True
            Else
                Return False
            End If
        End Get
    End Property
#End Region

#Region "Fields"
    Private m_memberMap As Dictionary(Of Integer, Integer)
    Private m_groupMap As Dictionary(Of Integer, Integer)
    Private m_orderedGroupNumbers As List(Of Integer)
#End Region

End Class
End Namespace
