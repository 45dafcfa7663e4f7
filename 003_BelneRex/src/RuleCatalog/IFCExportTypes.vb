' Collects per-pass statistics for IFC geometry preparation and folds them into one running
' summary. A caller fills in a PassResult with one pass's counts and timings, then hands it to
' PassSummary.RecordPass. RecordPass stores the object in a list and adds its values to the totals
' and to counters keyed by mode and by reason. The values are summed at the moment of recording,
' so a PassResult must be complete before it is passed in. Changing it afterwards alters what
' PassResults shows but not the totals.
Namespace RuleCatalog
Friend NotInheritable Class PassResult
    ''' <summary>
    ''' Holds the per-pass timings and counts of IFC geometry preparation.
    ''' </summary>
    Friend Property FallbackReason() As String = Resources2.ResourceStrings.c()
    Friend Property FailureStage As String = Resources2.ResourceStrings.c()
    Friend Property GeometryMemberCount() As Integer
    Friend Property GeometryMilliseconds() As Long
    Friend Property MemberCount() As Integer
    Friend Property PreparationMode() As BelneRex.IFCGeometryPreparationMode
    Friend Property Reason() As BelneRex.IFCGeometryPassReason
    Friend Property ResetMemberCount() As Integer
    Friend Property ResetMilliseconds() As Long
    Friend Property Succeeded() As Boolean
    Friend Property TopologyMemberCount() As Integer
    Friend Property TopologyMilliseconds() As Long
    ''' <summary>
    ''' This pair-check count is a Long, while the per-pass member counts are Integer.
    ''' </summary>
    Friend Property TopologyPairCheckCount() As Long
    Friend Property TotalMilliseconds() As Long
End Class
Friend NotInheritable Class PassSummary
    ''' <summary>
    ''' Tracks aggregate geometry-preparation timings across all attempted passes.
    ''' </summary>
    Private ReadOnly _passCountsByReason As New Dictionary(Of BelneRex.IFCGeometryPassReason, Integer)()
    Private ReadOnly _passResults As New List(Of PassResult)()
    Friend Property FallbackPassCount() As Integer
    Friend Property FullTopologyPassCount() As Integer
    Friend Property PassCount() As Integer
    Friend Property RestoredTopologySeedPassCount() As Integer
    ''' <summary>
    ''' The totals are Long, so summing many passes of Integer member counts cannot overflow the way
    ''' an Integer sum could.
    ''' </summary>
    Friend Property TotalGeometryMemberCount() As Long
    Friend Property TotalGeometryMilliseconds() As Long
    Friend Property TotalMemberCount() As Long
    Friend Property TotalMilliseconds() As Long
    Friend Property TotalResetMemberCount() As Long
    Friend Property TotalResetMilliseconds() As Long
    Friend Property TotalTopologyMemberCount() As Long
    Friend Property TotalTopologyMilliseconds() As Long
    Friend Property TotalTopologyPairCheckCount() As Long
    Friend ReadOnly Property PassResults() As IReadOnlyList(Of PassResult)
        Get
            ' AsReadOnly wraps the live list rather than copying it, so callers see passes
            ' recorded later but cannot add or remove entries.
            Return _passResults.AsReadOnly()
        End Get
    End Property
    Friend Sub RecordPass(ByVal passResult As PassResult)
        ' A null result is rejected before any counter changes, so the totals stay consistent with
        ' the list.
        If passResult Is Nothing Then
            Throw New ArgumentNullException(Resources2.ResourceStrings.tD())
        End If
        _passResults.Add(passResult)

        PassCount += 1
        ' Passes in any other mode raise neither counter, so FullTopologyPassCount plus
        ' RestoredTopologySeedPassCount can be less than PassCount.
        If passResult.PreparationMode = BelneRex.IFCGeometryPreparationMode.FullTopology Then
            FullTopologyPassCount += 1
        ElseIf passResult.PreparationMode = BelneRex.IFCGeometryPreparationMode.RestoredTopologySeed Then
            RestoredTopologySeedPassCount += 1
        End If
        ' Any fallback reason that is not null, empty or whitespace marks the pass as a fallback.
        If Not String.IsNullOrWhiteSpace(passResult.FallbackReason) Then
            FallbackPassCount += 1
        End If

        Dim reasonCount As Integer = 0
        ' When the reason has no entry yet, TryGetValue leaves reasonCount at 0, so the first pass
        ' with a reason stores 1 and the second stores 2.
        _passCountsByReason.TryGetValue(passResult.Reason, reasonCount)
        _passCountsByReason(passResult.Reason) = reasonCount + 1

        TotalMemberCount += passResult.MemberCount
        TotalResetMemberCount += passResult.ResetMemberCount
        TotalTopologyMemberCount += passResult.TopologyMemberCount
        TotalGeometryMemberCount += passResult.GeometryMemberCount
        TotalTopologyPairCheckCount += passResult.TopologyPairCheckCount
        TotalResetMilliseconds += passResult.ResetMilliseconds
        TotalTopologyMilliseconds += passResult.TopologyMilliseconds
        TotalGeometryMilliseconds += passResult.GeometryMilliseconds
        TotalMilliseconds += passResult.TotalMilliseconds
    End Sub
    Friend Function GetReasonCount(ByVal reason As BelneRex.IFCGeometryPassReason) As Integer
        Dim count As Integer = 0
        ' An unseen reason returns 0 without adding a dictionary entry.
        _passCountsByReason.TryGetValue(reason, count)
        Return count
    End Function
End Class
End Namespace
