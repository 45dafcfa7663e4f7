' Summarises a save attempt for its caller: outcome, success flag, recovery and diagnostic file
' paths, stage and final hashes, and messages. Nothing is initialised, so each property is Nothing
' or False until set.
Namespace MemberTopology
Friend Class SaveResult
    Property ContinuationAction As String
    Property CorrelationId As String
    Property Outcome As BelneRex.SaveOutcomeEnum
    Property OutcomeName As String
    Property Succeeded As Boolean
    Property TargetPath As String
    Property RecoveryFilePath As String
    Property DiagnosticsJsonPath As String
    Property DiagnosticsSummaryPath As String
    Property AutomaticBundlePath As String
    Property StageHash As String
    Property FinalHash As String
    Property FailureDetail As String
    Property UserMessage As String
End Class
End Namespace
