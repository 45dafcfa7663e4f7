' Hashes a string to a 32-bit value by xoring in each UTF-16 character, then multiplying.
Namespace App.Hashing
Friend NotInheritable Class Fnv1aHasher
    Friend Shared Function ComputeHash(input As String) As UInteger
        Dim hash As UInteger = 2166136261UI
        ' Nothing and an empty string both return the starting value unchanged.
        If input IsNot Nothing Then
            For i As Integer = 0 To input.Length - 1
                hash = (CUInt(AscW(input(i))) Xor hash) * 16777619UI
            Next
        End If
        Return hash
    End Function
End Class
End Namespace
