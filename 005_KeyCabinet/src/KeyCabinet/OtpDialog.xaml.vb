' Modal WPF dialog that collects a one-time code under a countdown. The constructor starts a
' one-second DispatcherTimer from the given number of seconds. Each tick lowers the remaining time
' and refreshes the label, and at zero the dialog closes with DialogResult False. Verify requires
' six digits, stores them in EnteredOtp and closes with True, so callers should read EnteredOtp
' only after a True result. The optional attempt id only tags log entries.
Imports System.Windows
Imports System.Windows.Threading
Imports Serilog

Namespace KeyCabinet
Partial Public Class OtpDialog
    Private ReadOnly _timer As DispatcherTimer
    Private ReadOnly _OtpActivationAttemptId As String
    Private _remainingTime As TimeSpan
    Public Property EnteredOtp As String

    ''' <summary>
    ''' The timeout is in seconds. With zero or a negative value, the dialog still closes on the
    ''' first tick, one second after opening.
    ''' </summary>
    Public Sub New(_OtpTimeOut As Integer, Optional _ActivationAttemptId As String = "")
        InitializeComponent()
        _OtpActivationAttemptId = _ActivationAttemptId

        Log.ForContext(Resources.SerilogSourceContext, Resources.OtpDialog_SourceContext).Debug(Resources.LogMessage_OtpDialog_Opened,
                           _OtpActivationAttemptId,
                           _OtpTimeOut)

        ' Initialize the timer
        _remainingTime = TimeSpan.FromSeconds(_OtpTimeOut)

        _timer = New DispatcherTimer With {
            .Interval = TimeSpan.FromSeconds(1)
        }
        AddHandler _timer.Tick, AddressOf OnTimerTick
        ' Stops the timer however the window closes, including the title-bar close, so a later
        ' tick cannot set DialogResult on a closed window.
        AddHandler Me.Closed, Sub(s, args) _timer.Stop()
        _timer.Start()

        UpdateTimerDisplay()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
        Log.ForContext(Resources.SerilogSourceContext, Resources.OtpDialog_SourceContext).Debug(Resources.LogMessage_OtpDialog_WindowLoaded, _OtpActivationAttemptId)
        txtOtp.Focus()
    End Sub

    Private Sub OnTimerTick(sender As Object, e As System.EventArgs)
        _remainingTime = _remainingTime.Subtract(TimeSpan.FromSeconds(1))
        UpdateTimerDisplay()

        ' Using "less than or equal" rather than "equal" also ends the countdown when it started
        ' at or below zero.
        If _remainingTime <= TimeSpan.Zero Then
            _timer.Stop()
            Log.ForContext(Resources.SerilogSourceContext, Resources.OtpDialog_SourceContext).Debug(Resources.LogMessage_OtpDialog_Timeout, _OtpActivationAttemptId)
            Me.DialogResult = False
            Me.Close()
        End If
    End Sub

    Private Sub UpdateTimerDisplay()
        ' Uses the Minutes and Seconds components: 90 seconds shows 1 and 30, but 3700 seconds
        ' shows 1 and 40 because the hour is dropped.
        lblTimer.Text = String.Format(Resources.OtpDialog_Timer, _remainingTime.Minutes, _remainingTime.Seconds)
    End Sub

    Private Sub btnVerify_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' Otp is a 6-digit numeric string.
        Dim otpText As String = txtOtp.Text.Replace(Resources.Empty, Resources.String_Empty).Trim()

        If String.IsNullOrWhiteSpace(otpText) Then
            Log.ForContext(Resources.SerilogSourceContext, Resources.OtpDialog_SourceContext).Debug(Resources.LogMessage_OtpDialog_Empty, _OtpActivationAttemptId)
            MessageBox.Show(Resources.OtpDialog_Empty, Resources.OtpDialog_Empty_Heading, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            txtOtp.Focus()
            Exit Sub
        ElseIf Not otpText.All(AddressOf Char.IsDigit) Then
            Log.ForContext(Resources.SerilogSourceContext, Resources.OtpDialog_SourceContext).Debug(Resources.LogMessage_OtpDialog_NonNumeric, _OtpActivationAttemptId, otpText.Length)
            MessageBox.Show(Resources.OtpDialog_IntegerOnly, Resources.OtpDialog_Empty_Heading, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            txtOtp.Focus()
            Exit Sub
        ElseIf otpText.Length <> 6 Then
            Log.ForContext(Resources.SerilogSourceContext, Resources.OtpDialog_SourceContext).Debug(Resources.LogMessage_OtpDialog_DigitCount, _OtpActivationAttemptId, otpText.Length)
            MessageBox.Show(Resources.OtpDialog_IntegerOnly, Resources.OtpDialog_Empty_Heading, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            txtOtp.Focus()
            Exit Sub
        Else
            Log.ForContext(Resources.SerilogSourceContext, Resources.OtpDialog_SourceContext).Debug(Resources.LogMessage_OtpDialog_Verified, _OtpActivationAttemptId, otpText.Length)
            Me.EnteredOtp = otpText
            ' The timer is stopped before closing so that a pending tick cannot overwrite the True
            ' result.
            _timer.Stop()
            Me.DialogResult = True
            Me.Close()
        End If
    End Sub
End Class
End Namespace
