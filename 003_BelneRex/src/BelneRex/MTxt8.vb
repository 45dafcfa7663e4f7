Namespace BelneRex
''' <summary>
''' Hidden text accessor that the code calls and no file defines: declared once where its caller
''' looks for it. It gives no text (see the README on hidden strings).
''' </summary>
Friend Module MTxt8
    Public Function Lg(key As String) As String
        Return String.Empty
    End Function
End Module
End Namespace
