' Two immutable records describe how a candidate member's data compares with its full data. A
' FieldDifference holds one field's values and presence flags on each side, and a MemberDifference
' groups those fields with the member's identifiers, a difference count and the coordinate
' tolerance from each side.
Namespace MemberTopology

    Friend NotInheritable Class FieldDifference

        Friend ReadOnly Property FieldName As String

        Friend ReadOnly Property CandidateValue As String

        Friend ReadOnly Property FullValue As String

        Friend ReadOnly Property CandidateFieldPresent As Boolean

        Friend ReadOnly Property FullFieldPresent As Boolean

        ''' <summary>
        ''' Assigns the arguments in order: field name, candidate value, full value, candidate
        ''' presence, full presence. Presence is stored apart from the value, so a field that is
        ''' absent can be recorded separately from the value it carries.
        ''' </summary>
        Friend Sub New(c As String, d As String, e As String, f As Boolean, g As Boolean)

            FieldName = c
            CandidateValue = d
            FullValue = e
            CandidateFieldPresent = f
            FullFieldPresent = g

        End Sub

    End Class

    Friend NotInheritable Class MemberDifference

        Friend ReadOnly Property MemberNodeID As String

        Friend ReadOnly Property MemberIdentity As String

        Friend ReadOnly Property DifferenceCount As Integer

        Friend ReadOnly Property Fields As IReadOnlyList(Of FieldDifference)

        Friend ReadOnly Property CandidateCoordinateTolerance As Decimal?

        Friend ReadOnly Property FullCoordinateTolerance As Decimal?

        ''' <summary>
        ''' Parameters map in order to node ID, identity, count, fields and the candidate and full
        ''' tolerances. DifferenceCount is stored as passed and is not derived from Fields.
        ''' </summary>
        Friend Sub New(
            c As String,
            d As String,
            e As Integer,
            f As IEnumerable(Of FieldDifference),
            g As Decimal?,
            h As Decimal?)

            MemberNodeID = c
            MemberIdentity = d
            DifferenceCount = e
            ' The sequence is copied into a new list, so later changes to the caller's collection
            ' do not show through Fields.
            Fields = f.ToList().AsReadOnly()
            CandidateCoordinateTolerance = g
            FullCoordinateTolerance = h

        End Sub

    End Class

End Namespace
