Namespace KeyCabinet
''' <summary>
''' BelneRex imports this; no member of it is used.
''' </summary>
Public NotInheritable Class ConfigIniValues
    Private Sub New()
    End Sub
End Class
End Namespace
