' Data holder with a name, four half-widths, levels and a row index.
Namespace MemberTopology
Friend Class RasterProfile

    Property RasterName As String
    Property XBottomHalfWidth As Double
    Property XTopHalfWidth As Double
    Property YBottomHalfWidth As Double
    Property YTopHalfWidth As Double
    Property Levels As New List(Of Double)
    ''' <summary>
    ''' Defaults to -1, outside every list index.
    ''' </summary>
    Property ExtensionRowIndex As Integer = (-1)

End Class
End Namespace
