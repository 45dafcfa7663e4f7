''' <summary>
''' Holds the settings for one notification; the service requires Owner and AnchorElement, and the
''' rest set the text, theme, timeout, closing options and layout spacing in device-independent
''' units.
''' </summary>
Public Class ViewerNotificationRequest
    Public Property AnchorElement As System.Windows.FrameworkElement

    Public Property CloseButtonVisible As Boolean = True

    Public Property CloseOnEscape As Boolean = False

    Public Property HorizontalPadding As Double = 18

    Public Property MaxWidth As Double = 420

    Public Property Message As String

    Public Property Owner As System.Windows.Window

    Public Property StackSpacing As Double = 10

    Public Property Theme As ViewerNotificationTheme

    Public Property Timeout As TimeSpan?

    Public Property VerticalOffset As Double = 18
End Class
