Imports Serilog

Namespace MemberTopology
''' <summary>Debug entries of the topology code, written only while IsEnabled (the view model's debug switch).</summary>
Public NotInheritable Class DebugLog
    Private Sub New()
    End Sub

    Public Shared Property IsEnabled As Boolean

    Public Shared Sub WriteDebug(logger As ILogger, template As String, ParamArray args As Object())
        If Not IsEnabled OrElse logger Is Nothing Then Return
        logger.Debug(template, args)
    End Sub
End Class
End Namespace
