' Maps a layout key to a fixed list of field names through one Select Case. Each call builds and
' returns a new list, so a caller can change its result without affecting later calls. A key that
' matches no case gets an empty list rather than Nothing.
Option Explicit On
Option Infer On
Option Strict On

Imports System.Collections.Generic


Namespace Grouping
''' <summary>
''' Resolves the list of field names for a layout key.
''' </summary>
Friend NotInheritable Class LayoutFieldResolver
    ''' <summary>
    ''' The private constructor stops instances from being created, so the class is used only
    ''' through its Shared function.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Gets the field names for the given key; unknown keys give an empty list.
    ''' </summary>
    Friend Shared Function ResolveFieldNames(key As String) As List(Of String)
        ' Cases are tried from the top and the first match returns. Different keys give lists of
        ' different lengths, from one name up to fourteen.
        Select Case key
            Case ""
                Return New List(Of String) From {"", ""}
            Case ""
                Return New List(Of String) From {"", ""}
            Case ""
                Return New List(Of String) From {"", ""}
            Case ""
                Return New List(Of String) From {"", "", ""}
            Case ""
                Return New List(Of String) From {"", ""}
            ' Two keys listed in one Case share the same one-name list.
            Case "", ""
                Return New List(Of String) From {""}
            Case ""
                Return New List(Of String) From {""}
            Case ""
                Return New List(Of String) From {"", "", "", "", "", "", ""}
            Case ""
                Return New List(Of String) From {"", "", "", ""}
            Case ""
                Return New List(Of String) From {"", ""}
            Case ""
                Return New List(Of String) From {"", ""}
            Case ""
                Return New List(Of String) From {"", "", ""}
            Case ""
                Return New List(Of String) From {"", "", "", ""}
            Case ""
                Return New List(Of String) From {"", "", "", "", ""}
            Case ""
                Return New List(Of String) From {"", "", ""}
            Case ""
                Return New List(Of String) From {"", ""}
            Case ""
                Return New List(Of String) From {"", "", "", "", "", "", ""}
            Case ""
                Return New List(Of String) From {"", "", "", "", "", "", "", "", "", "", "", "", "", ""}
            ' Returning an empty list instead of Nothing lets callers loop over or count the
            ' result without a null check.
            Case Else
                Return New List(Of String)
        End Select
    End Function
End Class
End Namespace
