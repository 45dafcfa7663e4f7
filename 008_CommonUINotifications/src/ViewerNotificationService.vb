' Shows notification windows stacked under an anchor element of their owner window, keeping one
' ordered list per owner in shared static state. ShowNotification validates a request, registers
' the window in its owner's list, hooks the owner's events once, shows the window and repositions
' the whole stack. ShowMessage is the convenience path: it replaces a caller's current
' notification and fills in a default theme. Closing a window removes it from the list and
' re-stacks the rest, while owner moves, resizes, state or layout changes and Escape presses are
' routed back through RefreshNotifications and the Escape handler.
Imports System.Windows
Imports System.Windows.Input

Public NotInheritable Class ViewerNotificationService
    ''' <summary>
    ''' List order is stacking order: a window's position in its owner's list is the index passed to
    ''' Reposition, so newer windows sit below older ones.
    ''' </summary>
    Private Shared ReadOnly s_windowsByOwner As New Dictionary(Of Window, List(Of ViewerNotificationWindow))()
    ''' <summary>
    ''' Owners whose events are already hooked, so EnsureOwnerAttached adds each set of handlers
    ''' only once per owner.
    ''' </summary>
    Private Shared ReadOnly s_attachedOwners As New HashSet(Of Window)()
    ''' <summary>
    ''' Used by ShowMessage when no theme is passed, so every such message shares this one instance
    ''' and its brushes.
    ''' </summary>
    Private Shared ReadOnly s_defaultTheme As New ViewerNotificationTheme() With {
            .BackgroundBrush = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(249, 252, 246)),
            .BorderBrush = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(218, 232, 208)),
            .ForegroundBrush = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(31, 43, 22)),
            .AccentBrush = New System.Windows.Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(96, 169, 23))
        }

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Throws for a missing request, owner or anchor, then returns the shown window so callers can
    ''' later pass it to CloseNotification or ShowMessage.
    ''' </summary>
    Public Shared Function ShowNotification(request As ViewerNotificationRequest) As ViewerNotificationWindow
        If request Is Nothing Then
            Throw New ArgumentNullException(NameOf(request))
        End If

        If request.Owner Is Nothing Then
            Throw New ArgumentException("Notification owner is required.", NameOf(request))
        End If

        If request.AnchorElement Is Nothing Then
            Throw New ArgumentException("Notification anchor element is required.", NameOf(request))
        End If

        Dim notificationWindow As New ViewerNotificationWindow(request)
        Dim owner As Window = request.Owner
        ' The window is added to the list before Show, so refreshes raised by its own Loaded and
        ' SizeChanged handlers already include it.
        Dim ownerWindows As List(Of ViewerNotificationWindow) = GetWindowsList(owner, True)
        notificationWindow.Owner = owner
        ownerWindows.Add(notificationWindow)
        EnsureOwnerAttached(owner)
        ' When a window finishes closing, it leaves the list, an emptied list is dropped, and the
        ' remaining windows move up to close the gap.
        AddHandler notificationWindow.Closed, Sub()
                                                  Dim windows As List(Of ViewerNotificationWindow) = GetWindowsList(owner, False)
                                                  If windows IsNot Nothing Then
                                                      windows.Remove(notificationWindow)
                                                      If windows.Count = 0 Then
                                                          s_windowsByOwner.Remove(owner)
                                                      End If

                                                      RefreshNotifications(owner)
                                                  End If
                                              End Sub
        notificationWindow.Show()
        RefreshNotifications(owner)
        Return notificationWindow
    End Function

    ''' <summary>
    ''' Unlike a bare request, whose CloseButtonVisible defaults to True, this path hides the close
    ''' button unless asked.
    ''' </summary>
    Public Shared Function ShowMessage(
        owner As Window,
        anchorElement As FrameworkElement,
        message As String,
        timeout? As TimeSpan,
        currentWindow As ViewerNotificationWindow,
        Optional closeOnEscape As Boolean = False,
        Optional closeButtonVisible As Boolean = False
    ) As ViewerNotificationWindow
        Return ShowMessage(owner, anchorElement, message, timeout, currentWindow, Nothing, closeOnEscape, closeButtonVisible)
    End Function

    Public Shared Function ShowMessage(
        owner As Window,
        anchorElement As FrameworkElement,
        message As String,
        timeout? As TimeSpan,
        currentWindow As ViewerNotificationWindow,
        theme As ViewerNotificationTheme,
        Optional closeOnEscape As Boolean = False,
        Optional closeButtonVisible As Boolean = False
    ) As ViewerNotificationWindow
        ' A blank or whitespace message shows nothing and leaves the current window open,
        ' returning it unchanged.
        If String.IsNullOrWhiteSpace(message) Then
            Return currentWindow
        End If

        ' The old window only starts its fade here; it stays in the owner's list until Closed
        ' fires, so the new window is stacked after it until then.
        If currentWindow IsNot Nothing Then
            CloseNotification(currentWindow)
        End If

        Dim resolvedTheme As ViewerNotificationTheme = If(theme, s_defaultTheme)
        Return ShowNotification(New ViewerNotificationRequest() With {
            .Owner = owner,
            .AnchorElement = anchorElement,
            .Message = message,
            .Theme = resolvedTheme,
            .Timeout = timeout,
            .CloseButtonVisible = closeButtonVisible,
            .CloseOnEscape = closeOnEscape
        })
    End Function

    ''' <summary>
    ''' Ignores Nothing and windows already fading out, so repeated calls from the button, timer or
    ''' Escape are harmless.
    ''' </summary>
    Public Shared Sub CloseNotification(window As ViewerNotificationWindow)
        If window Is Nothing OrElse window.IsClosing Then
            Return
        End If

        window.Dismiss()
    End Sub

    ''' <summary>
    ''' Reassigns every slot from list order. For example, with three windows, closing the first
    ''' makes the old second and third call Reposition with 0 and 1.
    ''' </summary>
    Public Shared Sub RefreshNotifications(owner As Window)
        If owner Is Nothing Then
            Return
        End If

        Dim windows As List(Of ViewerNotificationWindow) = GetWindowsList(owner, False)
        If windows Is Nothing Then
            Return
        End If

        For i As Integer = 0 To windows.Count - 1
            windows(i).Reposition(i)
        Next
    End Sub

    ''' <summary>
    ''' With create False, a missing owner entry yields Nothing rather than an empty list, which the
    ''' Closed, refresh and Escape paths use to skip work.
    ''' </summary>
    Private Shared Function GetWindowsList(owner As Window, Optional create As Boolean = True) As List(Of ViewerNotificationWindow)
        If owner Is Nothing Then
            Return Nothing
        End If

        If s_windowsByOwner.ContainsKey(owner) Then
            Return s_windowsByOwner(owner)
        End If

        If Not create Then
            Return Nothing
        End If

        Dim windows As New List(Of ViewerNotificationWindow)()
        s_windowsByOwner(owner) = windows
        Return windows
    End Function

    Private Shared Sub EnsureOwnerAttached(owner As Window)
        If owner Is Nothing OrElse s_attachedOwners.Contains(owner) Then
            Return
        End If

        ' Any owner move, resize, state change or layout pass re-stacks its notifications so they
        ' follow the anchor; LayoutUpdated fires on every layout pass.
        AddHandler owner.LocationChanged, Sub() RefreshNotifications(owner)
        AddHandler owner.SizeChanged, Sub() RefreshNotifications(owner)
        AddHandler owner.StateChanged, Sub() RefreshNotifications(owner)
        AddHandler owner.LayoutUpdated, Sub() RefreshNotifications(owner)
        AddHandler owner.PreviewKeyDown, AddressOf OwnerWindow_PreviewKeyDown
        ' Dropping both entries when the owner closes keeps the shared collections from holding
        ' closed windows.
        AddHandler owner.Closed, Sub()
                                     s_windowsByOwner.Remove(owner)
                                     s_attachedOwners.Remove(owner)
                                 End Sub
        s_attachedOwners.Add(owner)
    End Sub

    ''' <summary>
    ''' Handled in the preview phase on the owner, so Escape is caught before focused controls
    ''' inside it see the key.
    ''' </summary>
    Private Shared Sub OwnerWindow_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key <> Key.Escape Then
            Return
        End If

        Dim windows As List(Of ViewerNotificationWindow) = GetWindowsList(TryCast(sender, Window), False)
        If windows Is Nothing Then
            Return
        End If

        ' Matching windows are gathered first, so closing does not run while the owner's list is
        ' being enumerated.
        Dim escapeDismissWindows As New List(Of ViewerNotificationWindow)()
        For Each notificationWindow As ViewerNotificationWindow In windows
            If notificationWindow.CloseOnEscape Then
                escapeDismissWindows.Add(notificationWindow)
            End If
        Next

        If escapeDismissWindows.Count = 0 Then
            Return
        End If

        For Each notificationWindow As ViewerNotificationWindow In escapeDismissWindows
            CloseNotification(notificationWindow)
        Next

        ' The key is marked handled only when some window opted in to Escape closing; otherwise
        ' Escape reaches the owner's controls as usual.
        e.Handled = True
    End Sub
End Class
