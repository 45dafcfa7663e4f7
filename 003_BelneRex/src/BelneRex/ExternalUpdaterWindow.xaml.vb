Imports System.Windows
Imports System.Windows.Threading

Namespace BelneRex
Public Class ExternalUpdaterWindow

	''' <summary>
	''' Held until Loaded formats it for display.
	''' </summary>
	Dim _CurrentVersionStr As String
	Dim _LatestVersionStr As String

    Public Sub New(_VersionStr As String)
		' This call is required by the designer.
		InitializeComponent()

		' Add any initialization after the InitializeComponent() call.
		_CurrentVersionStr = _VersionStr
	End Sub

	Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs)
		TxtCurrentVersion.Text = ReleaseVersionFormat.ToDisplayVersion(_CurrentVersionStr)
		TxtLatestVersion.Text = ReleaseVersionFormat.ToDisplayVersion(_LatestVersionStr)

		' The window starts hidden and appears only once UpdateStatus passes _IsVisible as True.
		Visibility = Windows.Visibility.Hidden
	End Sub

	Private Sub Refresh()
        ' Waiting on an empty Background-priority action lets pending higher-priority render work
        ' run first, so the new status paints before the caller resumes.
        Dispatcher.Invoke(DispatcherPriority.Background, New Action(Sub()
                                                                    End Sub))

    End Sub

    ''' <summary>
    ''' Updates status of the update.
    ''' </summary>
    ''' <param name="_Message">Message to be displayed on the window.</param>
    ''' <param name="_Progress">Update progress.</param>
    ''' <param name="_IsVisible">Set the visibility of the window.</param>
    ''' <param name="_LatestVersStr">Latest BelneRex version release.</param>
    Public Sub UpdateStatus(_Message As String, _Progress As Integer, _IsVisible As Boolean, _LatestVersStr As String)

		' Invoke runs on the UI thread and blocks, so callers on a worker thread wait until the
		' status is applied.
		Me.Dispatcher.Invoke(Sub()
								TxtStatus.Text = _Message
								PbrStatus.Value = _Progress
                                _LatestVersionStr = _LatestVersStr
                                TxtLatestVersion.Text = ReleaseVersionFormat.ToDisplayVersion(_LatestVersStr)
								Visibility = If(_IsVisible, Windows.Visibility.Visible, Windows.Visibility.Hidden)
								Refresh()
							 End Sub)

	End Sub
End Class
End Namespace
