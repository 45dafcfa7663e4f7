Namespace RuleCatalog
''' <summary>Hidden string table read by IfcClasses.vb: no text (see the README).</summary>
Friend NotInheritable Class ID
    Private Sub New()
    End Sub

    Friend Shared ReadOnly AY138 As String = String.Empty, AY295 As String = String.Empty, AY296 As String = String.Empty,
        AY297 As String = String.Empty, AY298 As String = String.Empty, AY299 As String = String.Empty, AY300 As String = String.Empty,
        AY301 As String = String.Empty, AY302 As String = String.Empty, AY303 As String = String.Empty, AY304 As String = String.Empty,
        AY305 As String = String.Empty
End Class
End Namespace
