' Defines two WPF attached properties, UnitLabel (a string, default empty) and UnitCategory (a
' UnitCategory value, default None), that can be set on any DependencyObject such as a TextBox.
' The shared Get and Set methods are the accessors XAML uses to read and write them.
Imports System.Windows
Imports System.Windows.Controls

Public Class TextBoxExtensions
    ''' <summary>
    ''' Registered with FrameworkPropertyMetadata, while UnitCategory uses plain PropertyMetadata;
    ''' both supply only a default value and no change callback.
    ''' </summary>
    Public Shared ReadOnly UnitLabelProperty As DependencyProperty =
        DependencyProperty.RegisterAttached(
            "UnitLabel",
            GetType(String),
            GetType(TextBoxExtensions),
            New FrameworkPropertyMetadata(String.Empty)
        )

    Public Shared ReadOnly UnitCategoryProperty As DependencyProperty =
    DependencyProperty.RegisterAttached(
        "UnitCategory",
        GetType(UnitCategory),
        GetType(TextBoxExtensions),
        New PropertyMetadata(UnitCategory.None)
    )

    Public Shared Sub SetUnitLabel(ByVal d As DependencyObject, ByVal value As String)
        d.SetValue(UnitLabelProperty, value)
    End Sub

    Public Shared Function GetUnitLabel(ByVal d As DependencyObject) As String
        Return CStr(d.GetValue(UnitLabelProperty))
    End Function

    Public Shared Sub SetUnitCategory(ByVal d As DependencyObject, ByVal value As UnitCategory)
        d.SetValue(UnitCategoryProperty, value)
    End Sub

    Public Shared Function GetUnitCategory(ByVal d As DependencyObject) As UnitCategory
        Return CType(d.GetValue(UnitCategoryProperty), UnitCategory)
    End Function
End Class
