' Computes a 32-bit FNV-1a hash over a string's UTF-16 code units.
Namespace Hashing
Module Fnv1aHasher

    Friend Function ComputeHash(ByVal pStr As String) As UInteger
        Dim hash As UInteger = &H811C9DC5UI
        ' Null or empty input returns the offset basis unchanged.
        If pStr IsNot Nothing Then
            For Char_idx As Integer = 0 To pStr.Length - 1
                ' Multiplying in ULong and then masking keeps the low 32 bits without raising an
                ' overflow exception.
                hash = CUInt(((CULng(AscW(pStr.Chars(Char_idx))) Xor hash) * &H1000193UL) And &HFFFFFFFFUL)
            Next
        End If
        Return hash
    End Function

End Module
End Namespace
