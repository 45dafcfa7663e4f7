Imports System.Globalization
Imports System.Windows.Data

Namespace PatGen
''' <summary>True gives Collapsed and False gives Visible (the reverse of BooleanToVisibilityConverter).</summary>
Public Class InverseBooleanToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return If(TypeOf value Is Boolean AndAlso CBool(value), Visibility.Collapsed, Visibility.Visible)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return TypeOf value Is Visibility AndAlso CType(value, Visibility) <> Visibility.Visible
    End Function
End Class

''' <summary>
''' Picks one of two values given as "whenTrue|whenFalse" in the parameter, converted to the
''' target type (e.g. "1.0|0.45" for an opacity).
''' </summary>
Public Class BooleanToValueConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim choices = CStr(parameter).Split("|"c)
        Dim text = If(TypeOf value Is Boolean AndAlso CBool(value), choices(0), choices(choices.Length - 1))
        Return System.Convert.ChangeType(text, If(targetType = GetType(Object), GetType(String), targetType), CultureInfo.InvariantCulture)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Binding.DoNothing
    End Function
End Class
End Namespace
