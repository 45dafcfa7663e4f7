Imports System.Globalization
Imports System.Windows.Data

Namespace BelneRex
''' <summary>
''' The "ComboClr" converter of MainWindow.xaml's clearance rows: an arm's CSelectedID is the ClrID
''' of its selected clearance, counted from 1 (ClearanceList(CSelectedID - 1) in the code), while a
''' combo's SelectedIndex counts from 0.
''' </summary>
Public NotInheritable Class ClearanceIdToIndexConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then Return -1
        Return System.Convert.ToInt32(value, culture) - 1
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If value Is Nothing Then Return 0
        Return System.Convert.ToInt32(value, culture) + 1
    End Function
End Class
End Namespace
