' Builds a borderless, transparent, topmost notification window in code and drives its life cycle.
' The constructor creates the visual tree: a shadowed rounded border holding an accent strip, the
' wrapped message, an optional close button and a bottom progress bar. Loaded applies the
' request's theme and options, plays the slide-in fade, asks the service to re-stack, and when a
' positive timeout is set, starts both the progress animation and the dismiss timer. The timer,
' the close button and the service all end in Dismiss, which fades out before closing. The service
' calls Reposition with the window's stack index.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects
Imports System.Windows.Media

Imports System.Windows.Threading

Public Class ViewerNotificationWindow
    Inherits Window

    Private ReadOnly m_accentBorder As Border
    Private ReadOnly m_closeButton As Button
    Private ReadOnly m_contentBorder As Border
    Private ReadOnly m_messageTextBlock As TextBlock
    Private ReadOnly m_progressBar As Border
    Private ReadOnly m_progressTransform As ScaleTransform
    Private ReadOnly m_request As ViewerNotificationRequest
    ''' <summary>
    ''' Shared by the enter and exit slides, so Dismiss can start from wherever the enter slide
    ''' currently is.
    ''' </summary>
    Private ReadOnly m_shellTransform As TranslateTransform
    ''' <summary>
    ''' Fires once after the timeout to dismiss; Dismiss stops it so it cannot fire again during the
    ''' fade.
    ''' </summary>
    Private ReadOnly m_timer As DispatcherTimer
    ''' <summary>
    ''' Set once Dismiss starts; Loaded checks it so a window dismissed before loading skips its
    ''' enter animation and timer.
    ''' </summary>
    Private m_isClosing As Boolean

    Public Sub New(request As ViewerNotificationRequest)
        m_request = request
        m_timer = New DispatcherTimer()
        ' Starts 22 units up, the same offset the enter slide animates from, so the first frame
        ' does not jump.
        m_shellTransform = New TranslateTransform() With {.Y = -22}

        m_contentBorder = New Border() With {
            .CornerRadius = New CornerRadius(12),
            .Margin = New Thickness(12),
            .MinWidth = 300,
            .SnapsToDevicePixels = True,
            .Padding = New Thickness(0),
            .Effect = New DropShadowEffect() With {
                .BlurRadius = 16,
                .ShadowDepth = 0,
                .Opacity = 0.16
            },
            .RenderTransform = m_shellTransform
        }

        m_accentBorder = New Border() With {
            .CornerRadius = New CornerRadius(12, 0, 0, 12)
        }

        m_messageTextBlock = New TextBlock() With {
            .FontSize = 14,
            .Margin = New Thickness(18, 16, 12, 16),
            .TextWrapping = TextWrapping.Wrap,
            .VerticalAlignment = VerticalAlignment.Center
        }

        m_closeButton = New Button() With {
            .Width = 26,
            .Height = 26,
            .Margin = New Thickness(0, 9, 9, 0),
            .VerticalAlignment = VerticalAlignment.Top,
            .Content = ChrW(&HD7),
            .FontSize = 15,
            .FontWeight = FontWeights.SemiBold
        }

        ' Starts at zero width; the timeout animation scales it to full width.
        m_progressTransform = New ScaleTransform() With {
            .ScaleX = 0
        }

        ' RenderTransformOrigin at the left edge makes the bar grow rightwards rather than from
        ' its centre.
        m_progressBar = New Border() With {
            .Height = 3,
            .CornerRadius = New CornerRadius(0, 0, 8, 8),
            .HorizontalAlignment = HorizontalAlignment.Stretch,
            .VerticalAlignment = VerticalAlignment.Bottom,
            .IsHitTestVisible = False,
            .RenderTransformOrigin = New Point(0, 0.5),
            .RenderTransform = m_progressTransform
        }

        ' Transparency lets the rounded corners and drop shadow show over the owner, and
        ' ShowActivated False keeps focus in the owner when the window appears.
        AllowsTransparency = True
        Background = Brushes.Transparent
        Focusable = False
        ResizeMode = System.Windows.ResizeMode.NoResize
        ShowActivated = False
        ShowInTaskbar = False
        SizeToContent = System.Windows.SizeToContent.WidthAndHeight
        Topmost = True
        WindowStyle = System.Windows.WindowStyle.None

        Dim layoutGrid As Grid = New Grid()
        ' The fixed 7-unit column is the accent strip, the star column takes the message, and the
        ' auto column is as wide as the close button, or nothing when it is collapsed.
        layoutGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(7)})
        layoutGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(1, GridUnitType.Star)})
        layoutGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = GridLength.Auto})

        Grid.SetColumn(m_accentBorder, 0)
        Grid.SetColumn(m_messageTextBlock, 1)
        Grid.SetColumn(m_closeButton, 2)

        layoutGrid.Children.Add(m_accentBorder)
        layoutGrid.Children.Add(m_messageTextBlock)
        layoutGrid.Children.Add(m_closeButton)
        ' Spanning all three columns with bottom alignment lays the progress bar along the card's
        ' bottom edge, over the other content.
        Grid.SetColumnSpan(m_progressBar, 3)
        layoutGrid.Children.Add(m_progressBar)
        m_contentBorder.Child = layoutGrid
        Content = m_contentBorder

        AddHandler Loaded, AddressOf Window_Loaded
        AddHandler SizeChanged, AddressOf Window_SizeChanged
        AddHandler m_closeButton.Click, AddressOf CloseButton_Click
        AddHandler m_timer.Tick, AddressOf Timer_Tick
    End Sub

    Public ReadOnly Property IsClosing As Boolean
        Get
            Return m_isClosing
        End Get
    End Property

    Friend ReadOnly Property CloseOnEscape As Boolean
        Get
            Return m_request.CloseOnEscape
        End Get
    End Property

    ''' <summary>
    ''' Idempotent: after the first call, further calls return at once, so only one exit animation
    ''' and one Close happen.
    ''' </summary>
    Public Sub Dismiss()
        If m_isClosing Then
            Return
        End If

        m_isClosing = True
        m_timer.Stop()
        ' Fading from the current opacity means a dismiss during the enter fade continues smoothly
        ' instead of jumping back to fully visible.
        Dim fadeAnimation As DoubleAnimation = New DoubleAnimation() With {
            .From = Opacity,
            .To = 0,
            .Duration = TimeSpan.FromMilliseconds(180)
        }
        Dim moveAnimation As DoubleAnimation = New DoubleAnimation() With {
            .From = m_shellTransform.Y,
            .To = m_shellTransform.Y - 10,
            .Duration = TimeSpan.FromMilliseconds(180)
        }

        ' Close runs only after the 180 ms fade, and the service's Closed handler then removes the
        ' window and re-stacks the rest.
        AddHandler fadeAnimation.Completed, Sub() Close()
        BeginAnimation(OpacityProperty, fadeAnimation)
        m_shellTransform.BeginAnimation(TranslateTransform.YProperty, moveAnimation)
    End Sub

    ''' <summary>
    ''' Returns without moving the window while the anchor is unloaded or the owner has no
    ''' presentation source yet; the next refresh places it.
    ''' </summary>
    Friend Sub Reposition(index As Integer)
        If m_request.Owner Is Nothing OrElse m_request.AnchorElement Is Nothing OrElse Not m_request.AnchorElement.IsLoaded Then
            Return
        End If

        Dim source As PresentationSource = PresentationSource.FromVisual(m_request.Owner)
        If source Is Nothing OrElse source.CompositionTarget Is Nothing Then
            Return
        End If

        ' PointToScreen returns device pixels, while Left and Top are in device-independent units,
        ' so the anchor point is scaled back through the owner's device transform.
        Dim transformFromDevice As System.Windows.Media.Matrix = source.CompositionTarget.TransformFromDevice
        Dim anchorTopLeft As Point = transformFromDevice.Transform(m_request.AnchorElement.PointToScreen(New Point(0, 0)))
        Dim windowWidth As Double = If(ActualWidth > 0, ActualWidth, Width)
        ' Before the first layout, ActualHeight is zero, so 72 stands in as the card height for
        ' stacking.
        Dim windowHeight As Double = If(ActualHeight > 0, ActualHeight, 72)
        ' Each slot uses this window's own height. For example, anchor top 100, offset 18, height
        ' 72, spacing 10 and index 2 give 100 + 18 + 2 × 82 = 282.
        Dim targetTop As Double = anchorTopLeft.Y + m_request.VerticalOffset + (index * (windowHeight + m_request.StackSpacing))

        ' Centres the window under the anchor but never left of it. For example, anchor width 800
        ' and window width 324 give Left = anchor X + 238.
        Left = anchorTopLeft.X + Math.Max((m_request.AnchorElement.ActualWidth - windowWidth) / 2, 0)
        Top = targetTop
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        ' Requests built without a theme get the theme class's own defaults.
        Dim theme As ViewerNotificationTheme = If(m_request.Theme, New ViewerNotificationTheme())

        m_contentBorder.Background = theme.BackgroundBrush
        m_contentBorder.BorderThickness = New Thickness(0)
        m_contentBorder.MaxWidth = m_request.MaxWidth
        m_accentBorder.Background = theme.AccentBrush
        m_progressBar.Background = theme.AccentBrush
        ' The bar appears only for a positive timeout; a missing, zero or negative timeout keeps
        ' the window open until closed another way.
        m_progressBar.Visibility = If(m_request.Timeout.HasValue AndAlso m_request.Timeout.Value > TimeSpan.Zero, System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed)
        m_progressTransform.ScaleX = 0
        m_messageTextBlock.Foreground = theme.ForegroundBrush
        ' Overrides the constructor's left margin with the request's HorizontalPadding.
        m_messageTextBlock.Margin = New Thickness(m_request.HorizontalPadding, 16, 12, 16)
        m_messageTextBlock.Text = m_request.Message
        m_closeButton.Foreground = theme.ForegroundBrush
        m_closeButton.Background = Brushes.Transparent
        m_closeButton.BorderBrush = Brushes.Transparent
        m_closeButton.Visibility = If(m_request.CloseButtonVisible, System.Windows.Visibility.Visible, System.Windows.Visibility.Collapsed)

        Dim fadeAnimation As DoubleAnimation = New DoubleAnimation() With {
            .From = 0,
            .To = 1,
            .Duration = TimeSpan.FromMilliseconds(220)
        }
        Dim moveAnimation As DoubleAnimation = New DoubleAnimation() With {
            .From = -22,
            .To = 0,
            .Duration = TimeSpan.FromMilliseconds(220)
        }

        If Not m_isClosing Then
            BeginAnimation(OpacityProperty, fadeAnimation)
            m_shellTransform.BeginAnimation(TranslateTransform.YProperty, moveAnimation)
        End If

        ' Re-stacks once the window has its real size, because positions computed before loading
        ' used the fallback height.
        ViewerNotificationService.RefreshNotifications(m_request.Owner)

        ' The progress animation and the timer share the same duration, so the bar reaches full
        ' width just as the timer dismisses the window.
        If m_request.Timeout.HasValue AndAlso m_request.Timeout.Value > TimeSpan.Zero AndAlso Not m_isClosing Then
            Dim progressAnimation As DoubleAnimation = New DoubleAnimation() With {
                .From = 0,
                .To = 1,
                .Duration = m_request.Timeout.Value
            }
            m_progressTransform.BeginAnimation(ScaleTransform.ScaleXProperty, progressAnimation)
            m_timer.Interval = m_request.Timeout.Value
            m_timer.Start()
        End If
    End Sub

    ''' <summary>
    ''' A change in this window's size, such as text wrapping, moves every window in the stack.
    ''' </summary>
    Private Sub Window_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        ViewerNotificationService.RefreshNotifications(m_request.Owner)
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        Dismiss()
    End Sub

    Private Sub Timer_Tick(sender As Object, e As EventArgs)
        Dismiss()
    End Sub
End Class
