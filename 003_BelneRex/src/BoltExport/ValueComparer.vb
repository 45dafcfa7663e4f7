' Shared helpers decide whether two flagged decimal values or two text values differ; the private
' constructor stops instantiation.
Namespace BoltExport
    Friend NotInheritable Class ValueComparer
        Private Sub New()
        End Sub

        Friend Shared Function IsDifferent(firstFlag As Boolean, firstValue As Decimal, secondFlag As Boolean, secondValue As Decimal) As Boolean
            ' Values count only when both flags are False, so (True, 1, True, 2) is not different.
            Return firstFlag <> secondFlag OrElse (Not secondFlag AndAlso firstValue <> secondValue)
        End Function

        Friend Shared Function IsTextDifferent(firstText As String, secondText As String) As Boolean
            ' Nothing is replaced by the Resources2.ResourceStrings.c() text, then both sides are
            ' trimmed and compared ordinally ignoring case, so " Abc" matches "abc".
            Return Not String.Equals(If(firstText, Resources2.ResourceStrings.c()).Trim(), If(secondText, Resources2.ResourceStrings.c()).Trim(), StringComparison.OrdinalIgnoreCase)
        End Function
    End Class
End Namespace
