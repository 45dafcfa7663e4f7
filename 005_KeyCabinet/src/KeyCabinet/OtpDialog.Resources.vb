Namespace KeyCabinet
Partial Public Class OtpDialog
    ''' <summary>
    ''' The dialog's texts. Declared Shadows so that Resources.X in the dialog reads these rather
    ''' than the window's ResourceDictionary.
    ''' </summary>
    Private Shadows NotInheritable Class Resources
        Friend Const SerilogSourceContext As String = "SourceContext"
        Friend Const OtpDialog_SourceContext As String = "OtpDialog"
        Friend Const Empty As String = " "
        Friend Const String_Empty As String = ""
        Friend Const OtpDialog_Timer As String = "Time remaining: {0:00}:{1:00}"
        Friend Const OtpDialog_Empty As String = "Please enter the one-time password."
        Friend Const OtpDialog_Empty_Heading As String = "OTP Verification"
        Friend Const OtpDialog_IntegerOnly As String = "The one-time password must be 6 digits."
        Friend Const LogMessage_OtpDialog_Opened As String = "OTP dialog opened. Id={ActivationId}, TimeoutSeconds={TimeoutSeconds}"
        Friend Const LogMessage_OtpDialog_WindowLoaded As String = "OTP dialog loaded. Id={ActivationId}"
        Friend Const LogMessage_OtpDialog_Timeout As String = "OTP dialog timed out. Id={ActivationId}"
        Friend Const LogMessage_OtpDialog_Empty As String = "OTP entry empty. Id={ActivationId}"
        Friend Const LogMessage_OtpDialog_NonNumeric As String = "OTP entry not numeric. Id={ActivationId}, Length={Length}"
        Friend Const LogMessage_OtpDialog_DigitCount As String = "OTP entry has the wrong length. Id={ActivationId}, Length={Length}"
        Friend Const LogMessage_OtpDialog_Verified As String = "OTP entered. Id={ActivationId}, Length={Length}"
    End Class
End Class
End Namespace
