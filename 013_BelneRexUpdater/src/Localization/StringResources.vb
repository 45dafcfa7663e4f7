Namespace Localization
''' <summary>
''' The updater's hidden string table: every accessor gives no text.
''' </summary>
Friend NotInheritable Class StringResources
    Private Sub New()
    End Sub

    Friend Shared Function GetString66() As String
        Return String.Empty
    End Function
    Friend Shared Function GetString67() As String
        Return String.Empty
    End Function
    Friend Shared Function GetString68() As String
        Return String.Empty
    End Function
    Friend Shared Function GetString69() As String
        Return String.Empty
    End Function
    Friend Shared Function GetString70() As String
        Return String.Empty
    End Function
    Friend Shared Function GetString71() As String
        Return String.Empty
    End Function
    Friend Shared Function GetString72() As String
        Return String.Empty
    End Function
    Friend Shared Function GetString73() As String
        Return String.Empty
    End Function
    Friend Shared Function GetString74() As String
        Return String.Empty
    End Function
    Friend Shared Function GetString75() As String
        Return String.Empty
    End Function
    Friend Shared Function GetString76() As String
        Return String.Empty
    End Function
    Friend Shared Function GetString77() As String
        Return String.Empty
    End Function
    Friend Shared Function GetString78() As String
        Return String.Empty
    End Function
    Friend Shared Function GetString79() As String
        Return String.Empty
    End Function
    Friend Shared Function GetString80() As String
        Return String.Empty
    End Function
    Friend Shared Function GetString81() As String
        Return String.Empty
    End Function
    Friend Shared Function GetString201() As String
        Return String.Empty
    End Function
    Friend Shared Function GetString202() As String
        Return String.Empty
    End Function
End Class
End Namespace
