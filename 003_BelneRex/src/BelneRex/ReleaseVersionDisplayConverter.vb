' Formats a bound value for display only, one way. The value becomes a culture-invariant string,
' and ReleaseVersionFormat.ToDisplayVersion produces the text that is shown.
Imports System.Globalization
Imports System.Windows.Data

Namespace BelneRex
Public NotInheritable Class ReleaseVersionDisplayConverter
    Implements IValueConverter

    Public Function Convert(
                        _Value As Object,
                        _TargetType As Type,
                        _Parameter As Object,
                        _Culture As CultureInfo) As Object _
                        Implements IValueConverter.Convert

        Return ReleaseVersionFormat.ToDisplayVersion(
            System.Convert.ToString(
                _Value,
                CultureInfo.InvariantCulture))
    End Function

    Public Function ConvertBack(
                        _Value As Object,
                        _TargetType As Type,
                        _Parameter As Object,
                        _Culture As CultureInfo) As Object _
                        Implements IValueConverter.ConvertBack

        ' Binding.DoNothing leaves the source untouched, so edits in the target never write a
        ' version back.
        Return Binding.DoNothing
    End Function
End Class
End Namespace
