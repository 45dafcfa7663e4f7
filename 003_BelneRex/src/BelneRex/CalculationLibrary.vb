Imports System.Diagnostics
Imports AlreTor

Namespace BelneRex
''' <summary>
''' HF.ReadCalculationParameters, which LoadCalculationLibraryAsync calls:
''' reads the panel library through AlreTor.PanelLibraryCache and sorts its
''' panel headers into the name lists of the view model, timing each step for the log.
''' </summary>
Friend NotInheritable Class HF
    Private Sub New()
    End Sub

    Friend Shared Function ReadCalculationParameters(InputFilePath As String) As RuleCatalog.ModelSnapshot(Of List(Of PanelsInfo), List(Of PanelsInfo), List(Of PanelsInfo), List(Of PanelsInfo), List(Of PanelsInfo), List(Of PanelsInfo),
                                                                                                         List(Of String), List(Of String), List(Of String), List(Of String), List(Of String), List(Of String),
                                                                                                         Long, Long, Long, Long, Long, Integer)
        Dim total = Stopwatch.StartNew()
        Dim sw = Stopwatch.StartNew()
        PanelLibraryCache.Reload(InputFilePath)
        Dim reloadMs = sw.ElapsedMilliseconds

        sw.Restart()
        Dim headers As List(Of PanelsInfo) = PanelLibraryCache.GetAllPanelHeaders(InputFilePath)
        Dim headersMs = sw.ElapsedMilliseconds

        ' A panel belongs to the first group whose word its type contains; every other panel is a
        ' body panel. Body panels whose shape has no diagonal ("NoDia") are also listed apart.
        sw.Restart()
        Dim ext As New List(Of PanelsInfo), arms As New List(Of PanelsInfo), inclined As New List(Of PanelsInfo)
        Dim beam As New List(Of PanelsInfo), body As New List(Of PanelsInfo), nonDia As New List(Of PanelsInfo)
        For Each panel In headers
            Dim type As String = If(panel.PanelType, String.Empty)
            If type.IndexOf("Ext", StringComparison.OrdinalIgnoreCase) >= 0 Then
                ext.Add(panel)
            ElseIf type.IndexOf("Arm", StringComparison.OrdinalIgnoreCase) >= 0 Then
                arms.Add(panel)
            ElseIf type.IndexOf("Inclined", StringComparison.OrdinalIgnoreCase) >= 0 OrElse type.IndexOf("Peak", StringComparison.OrdinalIgnoreCase) >= 0 Then
                inclined.Add(panel)
            ElseIf type.IndexOf("Beam", StringComparison.OrdinalIgnoreCase) >= 0 Then
                beam.Add(panel)
            Else
                body.Add(panel)
                If If(panel.PanelShape, String.Empty).IndexOf("NoDia", StringComparison.OrdinalIgnoreCase) >= 0 Then nonDia.Add(panel)
            End If
        Next
        Dim categorizeMs = sw.ElapsedMilliseconds

        sw.Restart()
        Dim byPattern As Func(Of List(Of PanelsInfo), List(Of PanelsInfo)) =
            Function(list) list.OrderBy(Function(p) p.PanelPattern, StringComparer.OrdinalIgnoreCase).ToList()
        Dim fullBody = byPattern(body), fullExt = byPattern(ext), fullBeam = byPattern(beam)
        Dim fullArms = byPattern(arms), fullInclined = byPattern(inclined), fullNonDia = byPattern(nonDia)
        Dim sortMs = sw.ElapsedMilliseconds
        Dim names As Func(Of List(Of PanelsInfo), List(Of String)) = Function(list) list.Select(Function(p) p.PanelPattern).ToList()

        Return New RuleCatalog.ModelSnapshot(Of List(Of PanelsInfo), List(Of PanelsInfo), List(Of PanelsInfo), List(Of PanelsInfo), List(Of PanelsInfo), List(Of PanelsInfo),
                                             List(Of String), List(Of String), List(Of String), List(Of String), List(Of String), List(Of String),
                                             Long, Long, Long, Long, Long, Integer)(
            fullBody, fullExt, fullBeam, fullArms, fullInclined, fullNonDia,
            names(fullBody), names(fullNonDia), names(fullBeam), names(fullArms), names(fullInclined), names(fullExt),
            reloadMs, headersMs, categorizeMs, sortMs, total.ElapsedMilliseconds, headers.Count)
    End Function
End Class
End Namespace
