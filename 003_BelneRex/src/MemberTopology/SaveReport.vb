' Collects everything recorded about one save attempt: paths, hashes, outcome, timestamps,
' environment details, path probes and file checkpoints, kept separately for the stage file and
' the target. The constructor stamps the start time, sets the outcome to Unknown and creates every
' list, so callers can append to any list without a null check; the scalar strings and flags stay
' Nothing or False until set.
Imports System.Collections.Generic

Namespace MemberTopology
Friend Class SaveReport
    Property CorrelationId As String
    Property TargetPath As String
    Property TargetDirectory As String
    Property BaseFileName As String
    Property StageFilePath As String
    Property SeedFilePath As String
    Property SeedTemplateHash As String
    Property SeedHash As String
    Property StageHash As String
    Property FinalHash As String
    ''' <summary>
    ''' Outcome and OutcomeName are separate; the constructor syncs them once, but a later change to
    ''' Outcome does not update OutcomeName, so set both.
    ''' </summary>
    Property Outcome As BelneRex.SaveOutcomeEnum
    Property OutcomeName As String
    Property StartedUtc As String
    Property CompletedUtc As String
    Property StageVerified As Boolean
    Property TargetCopyAttempted As Boolean
    Property TargetCopySucceeded As Boolean
    Property FinalFilePresentAtAllCheckpoints As Boolean
    Property RecoveryFilePath As String
    Property DiagnosticsJsonPath As String
    Property DiagnosticsSummaryPath As String
    Property AutomaticBundlePath As String
    Property Environment As EnvironmentInfo
    Property PathProbes As List(Of PathProbe)
    Property StagePathProbes As List(Of PathProbe)
    Property VerificationCheckpoints As List(Of VerificationCheckpoint)
    Property StageVerificationCheckpoints As List(Of VerificationCheckpoint)
    Property SameBasenameFiles As List(Of String)
    Property StageSameBasenameFiles As List(Of String)
    Property Exceptions As List(Of String)
    Property Notes As List(Of String)

    Sub New()
        ' The start time is UTC text in the shared resource format; CompletedUtc gets no default
        ' here and stays Nothing until assigned.
        StartedUtc = DateTime.UtcNow.ToString(Resources2.ResourceStrings.TimestampFormat())
        Outcome = BelneRex.SaveOutcomeEnum.Unknown
        OutcomeName = Outcome.ToString()
        PathProbes = New List(Of PathProbe)()
        StagePathProbes = New List(Of PathProbe)()
        VerificationCheckpoints = New List(Of VerificationCheckpoint)()
        StageVerificationCheckpoints = New List(Of VerificationCheckpoint)()
        SameBasenameFiles = New List(Of String)()
        StageSameBasenameFiles = New List(Of String)()
        Exceptions = New List(Of String)()
        Notes = New List(Of String)()
    End Sub
End Class
End Namespace
