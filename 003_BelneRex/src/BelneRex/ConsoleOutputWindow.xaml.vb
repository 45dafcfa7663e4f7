Imports System.ComponentModel
Imports System.Windows

Namespace BelneRex
Public Class ConsoleOutputWindow

	''' <summary>
    ''' Appends text to log
    ''' </summary>
    ''' <param name="line">Line to be appended to the console</param>
	Public Sub AppendLine(line As String)
		TxtLog.AppendText(line & Environment.NewLine)
		
		' Moving the caret and scrolling keep the newest line in view.
		TxtLog.CaretIndex = TxtLog.Text.Length
		TxtLog.ScrollToEnd()
	End Sub

	''' <summary>
    ''' Clears the textbox
    ''' </summary>
	Public Sub ClearAll()
		TxtLog.Clear()
	End Sub

	''' <summary>
    ''' Checks if textbox has text.
    ''' </summary>
	Function HasText() As Boolean
		Return Not String.IsNullOrEmpty(TxtLog.Text)
	End Function

	Private Sub Copy_Click(sender As Object, e As Windows.RoutedEventArgs)
		Clipboard.SetText(TxtLog.Text)
	End Sub

	Private Sub Clear_Click(sender As Object, e As RoutedEventArgs)
		ClearAll()
	End Sub

	Private Sub Close_Click(sender As Object, e As Windows.RoutedEventArgs)
		Me.Close()
	End Sub

	''' <summary>
	''' Closing is cancelled and the window only hidden, so this instance and its collected log
	''' survive for the next Show; Close_Click ends up here too.
	''' </summary>
	Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
		e.Cancel = True
		Me.Hide()
	End Sub
End Class
End Namespace
