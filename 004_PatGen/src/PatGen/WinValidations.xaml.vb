Imports System.Windows.Media

Namespace PatGen
Public Class WinValidations

    ''' <summary>
    ''' Constructor: Initializes a new instance of the Validation class.
    ''' </summary>
    Public Sub New()
        'Set resource dictionary and window content.
        InitializeComponent()

        'Set the text of the validation results.
        SetValidationResults(My.Resources.ERRORstring, My.Resources.ERRORstring)
    End Sub

    ''' <summary>
    ''' Null or whitespace text shows NoErrors or NoWarnings in green; otherwise errors show in red
    ''' and warnings in blue.
    ''' </summary>
    Public Sub SetValidationResults(_ErrorText As String, _WarningText As String)
        'Set the text and color of the validation results.
        TxtErrors.Foreground = If(String.IsNullOrWhiteSpace(_ErrorText), Brushes.Green, Brushes.Red)
        TxtErrors.Text = If(String.IsNullOrWhiteSpace(_ErrorText), My.Resources.NoErrors, _ErrorText)
        TxtWarnings.Foreground = If(String.IsNullOrWhiteSpace(_WarningText), Brushes.Green, Brushes.Blue)
        TxtWarnings.Text = If(String.IsNullOrWhiteSpace(_WarningText), My.Resources.NoWarnings, _WarningText)
    End Sub
End Class
End Namespace
