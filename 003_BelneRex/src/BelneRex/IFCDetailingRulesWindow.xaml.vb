' Code-behind for a window whose handlers cast its DataContext to MainViewModel and hand the work
' to it. Activation reloads the rule catalog, Clear empties the search text, and Feedback opens a
' support mail draft.
Imports System.Windows
Imports MemberTopology

Namespace BelneRex
Public Class IFCDetailingRulesWindow

	''' <summary>
	''' Runs on every activation, so the catalog is reloaded each time the window regains focus;
	''' nothing happens if DataContext is not a MainViewModel.
	''' </summary>
	Private Sub Window_Activated(sender As Object, e As EventArgs)
		Dim _MainViewModel As MainViewModel = TryCast(DataContext, MainViewModel)
		_MainViewModel?.LoadRuleCatalog()
	End Sub

	Private Sub ClearButton_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
		Dim _MainViewModel As MainViewModel = TryCast(DataContext, MainViewModel)
		If Not _MainViewModel Is Nothing Then
			_MainViewModel.IFCDetailingRulesSearchText = String.Empty
			SearchTextBox.Focus()
		End If
	End Sub

	''' <summary>
	''' Event handler for the Feedback button.
	''' Opens the support mail draft.
	''' </summary>
	Private Sub OpenFeedbackDraftButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
		Dim _mainViewModel As MainViewModel = TryCast(DataContext, MainViewModel)

		' A missing or mismatched DataContext is shown to the user instead of throwing.
		If _mainViewModel Is Nothing Then
			MessageBox.Show(Me, AppStrings.ErrorUnexpectedViewModelType, AppStrings.ErrorTitle, MessageBoxButton.OK, MessageBoxImage.Information)
			Return
		End If

		Try
			_mainViewModel.OpenSupportMailDraft()
		Catch ex As Exception
			' Any failure is logged with the application version, then a generic warning is shown
			' and the window stays open.
			AppGlobals.LoggerFor("FeedbackDialog").Error(ex, String.Format(AppStrings.ErrorFeedbackDraftOpen, My.Application.Info.Version, ex.Message))
			MessageBox.Show(Me, AppStrings.ErrorFeedbackDraftOpenUserMessage, AppStrings.ErrorTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
		End Try
	End Sub

	Private Sub CloseButton_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
		Me.Close()
	End Sub

End Class
End Namespace
