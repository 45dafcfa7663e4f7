' Binds a group of radio buttons to one enum value, with each button passing its own enum member
' as the converter parameter.
Imports System.Windows.Data

Public Class TG_RadioBool_To_Enum_Converter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' When the value is unset, only the Default button shows as checked.
        If value Is Nothing Then
            Return parameter.Equals(Pat_Enums.DeviationEnum.Default)
        End If
        Return value?.Equals(parameter)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Unchecked buttons return DoNothing, so they don't overwrite the value written by the
        ' newly checked button.
        If value Is Nothing OrElse Not value.Equals(True) Then
            Return System.Windows.Data.Binding.DoNothing
        End If
        Return parameter
    End Function

End Class
