' Bundles a verification result with the mismatching node IDs, the per-member differences and the
' full calculated signature set. Construction is rejected when the result or the snapshot is
' missing.
Namespace RuleCatalog
Friend NotInheritable Class VerificationOutcome

    Friend ReadOnly Property Verification As VerificationResult

    Friend ReadOnly Property MismatchNodeIDs As IReadOnlyList(Of String)

    Friend ReadOnly Property MismatchDetails As IReadOnlyList(Of MemberTopology.MemberDifference)

    Friend ReadOnly Property MismatchFieldCount As Integer

    Friend ReadOnly Property FullSnapshot As MemberTopology.MemberSignatureSet

    Friend Sub New(ByVal _Verification As VerificationResult,
            ByVal _MismatchNodeIDs As IEnumerable(Of String),
            ByVal _FullSnapshot As MemberTopology.MemberSignatureSet,
            Optional ByVal _MismatchDetails As IEnumerable(Of MemberTopology.MemberDifference) = Nothing)

        If _Verification Is Nothing Then
            Throw New ArgumentNullException(NameOf(_Verification))
        End If

        If _FullSnapshot Is Nothing Then
            Throw New ArgumentNullException(NameOf(_FullSnapshot))
        End If

        Verification = _Verification
        ' Both sequences are copied into read-only lists here, with Nothing becoming an empty
        ' list.
        MismatchNodeIDs = (If(_MismatchNodeIDs, Enumerable.Empty(Of String)())).ToList().AsReadOnly()
        FullSnapshot = _FullSnapshot
        MismatchDetails = (If(_MismatchDetails, Enumerable.Empty(Of MemberTopology.MemberDifference)())).ToList().AsReadOnly()
        ' Totals the per-member difference counts; for example, details with 3 and 1 differences
        ' give 4, and no details give 0.
        MismatchFieldCount = MismatchDetails.Sum(Function(c) c.DifferenceCount)

    End Sub

End Class

End Namespace
