' Shows validation results in two stacked panels, one for errors and one for warnings. Plain text
' passed to SetValidationResults is wrapped as a single unlabelled category, then goes through the
' same category path. PopulateValidationPanel rebuilds each panel from scratch. When no non-blank
' category is left, the panel shows only a status message. The refresh button only raises
' RefreshRequested; the owner must supply new results by calling SetValidationResults again.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace BelneRex
Public Class ValidationsWindow
    Public Event RefreshRequested As EventHandler

    ''' <summary>
    ''' The getter reads the button's real visibility, so Hidden also counts as not visible. The
    ''' setter uses Collapsed, so the button takes no layout space.
    ''' </summary>
    Public Property IsRefreshButtonVisible As Boolean
        Get
            Return RefreshButton.Visibility = Visibility.Visible
        End Get
        Set(value As Boolean)
            RefreshButton.Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Nothing or blank text yields an empty list, so that panel shows its status message instead
    ''' of an item.
    ''' </summary>
    Public Sub SetValidationResults(errorText As String, warningText As String)
        SetValidationResults(
            GetCategoryItems(errorText),
            GetCategoryItems(warningText))
    End Sub

    Public Sub SetValidationResults(
            errorCategories As IEnumerable(Of KeyValuePair(Of String, String)),
            warningCategories As IEnumerable(Of KeyValuePair(Of String, String)))

        ' Error values that match the status wording are drawn green and all other error values
        ' red. Warnings below use blue for the others.
        PopulateValidationPanel(
            ErrorValidationsPanel,
            errorCategories,
            My.Resources.lDV4FF2B08,
            Brushes.Green,
            Brushes.Red)

        PopulateValidationPanel(
            WarningValidationsPanel,
            warningCategories,
            My.Resources.lBV4189A3B,
            Brushes.Green,
            Brushes.Blue)
    End Sub

    ''' <summary>
    ''' The key is left empty so PopulateValidationPanel draws no bold heading for this single
    ''' category.
    ''' </summary>
    Private Function GetCategoryItems(text As String) As IEnumerable(Of KeyValuePair(Of String, String))
        Dim items As List(Of KeyValuePair(Of String, String)) = New List(Of KeyValuePair(Of String, String))()

        If Not String.IsNullOrWhiteSpace(text) Then
            items.Add(New KeyValuePair(Of String, String)(String.Empty, text))
        End If

        Return items
    End Function

    Private Sub PopulateValidationPanel(
        panel As StackPanel,
        categories As IEnumerable(Of KeyValuePair(Of String, String)),
        statusText As String,
        statusBrush As Brush,
        validationBrush As Brush)

        If panel Is Nothing Then Return

        ' Clearing first means that repeated calls, such as after a refresh, replace the earlier
        ' content instead of appending to it.
        panel.Children.Clear()

        ' A Nothing sequence is treated as empty. Entries with blank values are dropped, so they
        ' neither show nor keep the status message away.
        Dim validCategories As List(Of KeyValuePair(Of String, String)) = (If(categories, New List(Of KeyValuePair(Of String, String)))).Where(
            Function(item) Not String.IsNullOrWhiteSpace(item.Value)).ToList()

        If Not validCategories.Any() Then
            ' The status text is wrapped on both sides by the same resource string and drawn in
            ' statusBrush with no margin.
            panel.Children.Add(CreateValidationTextBox(My.Resources.lOV19DF7ED & statusText & My.Resources.lOV19DF7ED, statusBrush, FontWeights.Normal, New Thickness(0)))
            Return
        End If

        For index As Integer = 0 To validCategories.Count - 1
            Dim category As KeyValuePair(Of String, String) = validCategories(index)

            ' A heading is added only for a non-blank key. The index counts the filtered list, so
            ' the first entry gets top margin 0 and any later heading gets 10: index 0 gives
            ' (0,0,0,4) and index 2 gives (0,10,0,4).
            If Not String.IsNullOrWhiteSpace(category.Key) Then
                panel.Children.Add(CreateValidationTextBox(
                    category.Key,
                    Brushes.Black,
                    FontWeights.Bold,
                    New Thickness(0, If(index = 0, 0, 10), 0, 4)))
            End If

            ' A value equal to the status text or to either of two resource strings keeps the
            ' status colour, and anything else takes the validation colour.
            Dim itemBrush As Brush = If(IsValidationValue(category.Value, statusText), statusBrush, validationBrush)

            panel.Children.Add(CreateValidationTextBox(
                category.Value.Trim(),
                itemBrush,
                FontWeights.Normal,
                New Thickness(0, 0, 0, 8)))
        Next
    End Sub

    ''' <summary>
    ''' Both sides are trimmed, Nothing counts as empty, and case is ignored, so "  ok " matches
    ''' "OK".
    ''' </summary>
    Private Shared Function IsValidationValue(value As String, statusText As String) As Boolean
        Dim normalizedValue As String = (If(value, String.Empty)).Trim()

        Return String.Equals(normalizedValue, If(statusText, String.Empty).Trim(), StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(normalizedValue, My.Resources.lMV484873E, StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(normalizedValue, My.Resources.lNV618FE0B, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function CreateValidationTextBox(
        text As String,
        textForeground As Brush,
        textFontWeight As FontWeight,
        textMargin As Thickness) As TextBox

        ' A read-only TextBox keeps the text selectable. Style = Nothing drops any implicit style,
        ' and zero border, zero padding and a transparent background make it look like plain text.
        Return New TextBox() With
        {
            .Text = If(text, String.Empty),
            .IsReadOnly = True,
            .Style = Nothing,
            .BorderThickness = New Thickness(0),
            .Padding = New Thickness(0),
            .Background = Brushes.Transparent,
            .Foreground = textForeground,
            .FontWeight = textFontWeight,
            .Margin = textMargin,
            .FontSize = 15,
            .TextWrapping = TextWrapping.Wrap,
            .FontFamily = New FontFamily(My.Resources.lPV79ECDF8)
        }
    End Function

    ''' <summary>
    ''' The window does not recompute anything itself; the subscriber has to push fresh results.
    ''' </summary>
    Private Sub RefreshButton_Click(sender As Object, e As RoutedEventArgs)
        RaiseEvent RefreshRequested(Me, EventArgs.Empty)
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub
End Class
End Namespace
