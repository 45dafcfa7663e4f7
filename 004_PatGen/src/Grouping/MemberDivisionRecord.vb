Imports System.Collections.Generic
Imports System.Linq

Namespace Grouping
''' <summary>
''' Records how one member row was divided into new members.
''' </summary>
Friend NotInheritable Class MemberDivisionRecord
    Friend Sub New(rowIndex As Integer,
                   originalMemberIds As IEnumerable(Of Integer),
                   newMemberIds As IEnumerable(Of Integer),
                   previousDivisions As Integer,
                   newDivisions As Integer,
                   faceBlockCount As Integer)
        Me.RowIndex = rowIndex
        ' Both ID sequences are copied here, so later changes to the passed sequences do not show.
        ' A null sequence throws.
        Me.OriginalMemberIds = originalMemberIds.ToList()
        Me.NewMemberIds = newMemberIds.ToList()
        Me.PreviousDivisions = previousDivisions
        Me.NewDivisions = newDivisions
        Me.FaceBlockCount = faceBlockCount
    End Sub

    Friend ReadOnly Property RowIndex As Integer

    Friend ReadOnly Property OriginalMemberIds As List(Of Integer)

    Friend ReadOnly Property NewMemberIds As List(Of Integer)

    Friend ReadOnly Property PreviousDivisions As Integer

    Friend ReadOnly Property NewDivisions As Integer

    Friend ReadOnly Property FaceBlockCount As Integer

    ''' <summary>
    ''' The first of the original member IDs.
    ''' </summary>
    Friend ReadOnly Property LogicalMemberId As Integer
        Get
            ' Throws when there are no original member IDs.
            Return OriginalMemberIds.First()
        End Get
    End Property

    ''' <summary>
    ''' The new member IDs joined into one text.
    ''' </summary>
    Friend ReadOnly Property NewMemberNumberText As String
        Get
            Return String.Join(ActiveCommaWithSpace, NewMemberIds.Select(Function(id) id.ToString()))
        End Get
    End Property

    ''' <summary>
    ''' The single new member ID, or the range from the first to the last one.
    ''' </summary>
    Friend ReadOnly Property NewMemberIdRange As String
        Get
            ' Several IDs are shown as first to last only. For example, 12, 13 and 14 give 12 and
            ' 14, and the IDs in between are not checked. An empty list throws.
            If NewMemberIds.Count = 1 Then
                Return NewMemberIds(0).ToString()
            End If
            Return String.Format("", NewMemberIds.First(), NewMemberIds.Last())
        End Get
    End Property

    ''' <summary>
    ''' Builds a one-line description of the division.
    ''' </summary>
    Friend Function BuildDescription() As String
        ' A single division uses fixed text, and any other count is formatted into the text.
        Dim divisionText As String = If(NewDivisions = 1, "", String.Format("", NewDivisions))
        ' Only a face block count of exactly 2 adds the extra text.
        If FaceBlockCount = 2 Then
            divisionText &= ""
        End If
        Return String.Format("", LogicalMemberId, divisionText, NewMemberIdRange)
    End Function
End Class
End Namespace
