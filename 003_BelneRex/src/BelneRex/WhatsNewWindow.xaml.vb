' Shows release notes with a "don't show again" checkbox that is mirrored into
' DontShowAgainThisVersion. The caller sets the property before the window loads, and it is copied
' into the checkbox on Loaded. It is read back on Closed and by the close button, so the caller
' can read it after the window closes however it was closed. The copy button builds plain text
' from the latest note of a MainViewModel DataContext and puts it on the clipboard.
Imports System.Text
Imports System.Windows

Namespace BelneRex
Public Class WhatsNewWindow
    Public Property DontShowAgainThisVersion As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub WhatsNewWindow_Loaded(sender As Object, e As RoutedEventArgs)
        ' Loaded runs after the caller's setup, so the checkbox starts from the caller's value.
        ChkDontShow.IsChecked = DontShowAgainThisVersion
    End Sub

    Private Sub WhatsNewWindow_Closed(sender As Object, e As EventArgs)
        ' This also covers closing by other means, such as the title bar. GetValueOrDefault turns
        ' an indeterminate (Nothing) state into False.
        DontShowAgainThisVersion = ChkDontShow.IsChecked.GetValueOrDefault()
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As RoutedEventArgs)
        ' DialogResult True lets a ShowDialog caller tell this button apart from other ways of
        ' closing.
        DontShowAgainThisVersion = ChkDontShow.IsChecked.GetValueOrDefault()
        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub BtnCopy_Click(sender As Object, e As RoutedEventArgs)
        Dim viewModel As MainViewModel = TryCast(Me.DataContext, MainViewModel)

        ' If there is no MainViewModel or no note marked IsLatest, nothing happens and the
        ' clipboard is left untouched.
        If viewModel Is Nothing Then Return

        Dim note As MainViewModel.ReleaseNoteDisplay =
            viewModel.Notes.FirstOrDefault(Function(item) item.IsLatest)

        If note Is Nothing Then Return

        Dim sb As StringBuilder = New StringBuilder()

        sb.AppendLine(
            String.Format(
                My.Resources.lMV14773A6,
                ReleaseVersionFormat.ToDisplayVersion(note.RVersion),
                note.RDate))

        If Not String.IsNullOrWhiteSpace(note.RIntro) Then
            sb.AppendLine()
            sb.AppendLine(note.RIntro)
        End If

        ' Features follow RFeatures order, and the printed number comes from feature.Order, not
        ' from position. Blank summary and location are skipped, and each how-to step and detail
        ' gets its own formatted line.
        For Each feature As ReleaseFeature In note.RFeatures
            sb.AppendLine()
            sb.AppendLine(
                String.Format(
                    My.Resources.lCV23F9750,
                    feature.Order,
                    feature.Title))

            If Not String.IsNullOrWhiteSpace(feature.Summary) Then
                sb.AppendLine(feature.Summary)
            End If

            If Not String.IsNullOrWhiteSpace(feature.WhereToFind) Then
                sb.AppendLine(
                    String.Format(
                        My.Resources.lRV5CCC30C,
                        feature.WhereToFind))
            End If

            For Each item As String In feature.HowToUse
                sb.AppendLine(
                    String.Format(
                        My.Resources.lOV3CA838F,
                        item))
            Next

            For Each detail As String In feature.Details
                sb.AppendLine(
                    String.Format(
                        My.Resources.lVV25A2197,
                        detail))
            Next
        Next

        ' Sections come after the features. A section whose key matches the resource string,
        ' ignoring case, is left out. Each other section prints its key as a heading, then its
        ' items in the same format as feature details.
        For Each pair As KeyValuePair(Of String, List(Of String)) In note.RSections

            If String.Equals(
                    pair.Key,
                    My.Resources.lCV58116E7,
                    StringComparison.OrdinalIgnoreCase) Then

                Continue For
            End If

            sb.AppendLine()
            sb.AppendLine(pair.Key)

            For Each item As String In pair.Value
                sb.AppendLine(
                    String.Format(
                        My.Resources.lVV25A2197,
                        item))
            Next
        Next

        ' SetText replaces whatever was on the clipboard with the assembled text.
        Clipboard.SetText(sb.ToString())
    End Sub
End Class
End Namespace
