' Groups the four brushes a notification paints with; each property starts with its own
' solid-colour default.
Imports System.Windows.Media

''' <summary>
''' The window creates a fresh instance of this when its request carries no theme.
''' </summary>
Public Class ViewerNotificationTheme
    Public Property AccentBrush As Brush = New SolidColorBrush(Color.FromRgb(0, 122, 204))

    Public Property BackgroundBrush As Brush = New SolidColorBrush(Color.FromRgb(250, 252, 255))

    Public Property BorderBrush As Brush = New SolidColorBrush(Color.FromRgb(218, 226, 236))

    Public Property ForegroundBrush As Brush = New SolidColorBrush(Color.FromRgb(35, 42, 52))
End Class
