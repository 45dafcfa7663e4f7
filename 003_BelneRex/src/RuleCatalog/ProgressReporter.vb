' Wraps a progress callback and drops reports that would move progress backwards or repeat the
' last one. It keeps the last percent and stage name that were forwarded; the percent starts at
' -1, so a first report at 0 passes.
Namespace RuleCatalog
Friend NotInheritable Class ProgressReporter
    ''' <summary>
    ''' Forwards progress updates only when the percent increases, or when the stage name
    ''' changes at the same percent, so no redundant progress events are emitted.
    ''' </summary>
    Private ReadOnly _progressChanged As Action(Of Integer, String, String)
    Private _lastPercentComplete As Integer = -1
    Private _lastStageName As String = Resources2.ResourceStrings.c()
    Friend Sub New(ByVal progressChanged As Action(Of Integer, String, String))
        If progressChanged Is Nothing Then
            Throw New ArgumentNullException(Resources2.ResourceStrings.N())
        End If
        _progressChanged = progressChanged
    End Sub

    Friend Sub Report(ByVal percentComplete As Integer, ByVal displayMessage As String, ByVal stageDetail As String)
        ' Out-of-range values are clamped, for example 150 becomes 100 and -5 becomes 0.
        Dim clampedPercent As Integer = Math.Max(0, Math.Min(100, percentComplete))
        Dim safeStageName As String = If(displayMessage, Resources2.ResourceStrings.c())
        ' A lower percent is dropped even if the stage name changed; after 40, a report of 30 is
        ' ignored.
        If clampedPercent < _lastPercentComplete Then
            Return
        End If
        ' The stage detail is not compared, so a report that changes only the detail at the same
        ' percent and name is dropped.
        If clampedPercent = _lastPercentComplete AndAlso String.Equals(safeStageName, _lastStageName, StringComparison.Ordinal) Then
            Return
        End If

        _lastPercentComplete = clampedPercent
        _lastStageName = safeStageName
        _progressChanged(clampedPercent, safeStageName, If(stageDetail, Resources2.ResourceStrings.c()))
    End Sub
End Class
End Namespace
