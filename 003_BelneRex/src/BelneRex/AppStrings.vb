Namespace BelneRex
''' <summary>
''' Readable message texts of the feedback button (IFCDetailingRulesWindow).
''' Values follow their names and callers.
''' </summary>
Friend NotInheritable Class AppStrings
    Private Sub New()
    End Sub
    Public Const ErrorTitle As String = "Error"
    Public Const ErrorUnexpectedViewModelType As String = "The window is not bound to the main view model."
    ''' <summary>{0} the application version, {1} the exception message.</summary>
    Public Const ErrorFeedbackDraftOpen As String = "Opening the feedback mail draft failed (version {0}): {1}"
    Public Const ErrorFeedbackDraftOpenUserMessage As String = "The feedback mail draft could not be opened."
End Class
End Namespace
