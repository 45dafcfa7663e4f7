''' <summary>
''' WPF binding converters that turn booleans, numbers, enums and visibility values into other
''' booleans, brushes, visibilities or scaled numbers. Each class implements IValueConverter or
''' IMultiValueConverter on its own; they share no state and need no call order. The single-value
''' converters map one bound value, while the multi-value ones combine two or three bound values
''' with And or Or. Most ConvertBack methods throw, so those converters work only in one-way
''' bindings; the inverse boolean, math and enum-to-boolean converters also convert back.
''' </summary>
Public Class TG_InverseBoolean_Converter
	Implements System.Windows.Data.IValueConverter

	Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

		' Any input that is not a Boolean, such as the string "True", yields True instead of being
		' converted.
		If value.GetType IsNot GetType(Boolean) Then Return True

		' Not on the late-bound Object negates the boxed Boolean, so True returns False.
		Return Not value

	End Function

	Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

		' ConvertBack mirrors Convert, so a two-way binding gets back the original value after the
		' two inversions.
		If value.GetType IsNot GetType(Boolean) Then Return True

		Return Not value

	End Function

End Class

Public Class TG_Math_Converter
	Implements System.Windows.Data.IValueConverter

	Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

		' Scales by 0.9 and negates when the parameter is exactly "Minus"; a value of 100 with
		' "Minus" becomes -90, and with any other parameter becomes 90.
		Return value * 0.9 * If((parameter IsNot Nothing AndAlso CStr(parameter) = "Minus"), -1, 1)

	End Function

	Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

		' Undoes Convert: -90 with "Minus" gives -90 / 0.9 * -1 = 100, restoring the source value.
		Return value / 0.9 * If((parameter IsNot Nothing AndAlso CStr(parameter) = "Minus"), -1, 1)

	End Function

End Class

Public Class TG_NumberGreaterThanZero_Converter
	Implements System.Windows.Data.IValueConverter

	Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

		' Nothing counts as not positive.
		If value Is Nothing Then
			Return False
		End If

		Dim number As Decimal
		Try
			' Strings are parsed with the binding culture and NumberStyles.Any, so under a culture
			' with a comma decimal separator "1,5" gives 1.5 and True; text that does not parse
			' returns False.
			If TypeOf value Is String Then
				If Not Decimal.TryParse(CStr(value), Globalization.NumberStyles.Any, culture, number) Then
					Return False
				End If
			Else
				' Values CDec cannot convert, such as a Date, or that exceed the Decimal range,
				' such as the Double 1E30, throw into the Catch and return False.
				number = CDec(value)
			End If
		Catch
			Return False
		End Try

		Return number > 0

	End Function

	Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

		Throw New NotImplementedException()

	End Function

End Class

Public Class TG_Boolean_To_EnableColor_Converter
	Implements System.Windows.Data.IValueConverter

	Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

		' CBool also accepts Nothing, which converts to False and so gives the gray brush.
		If CBool(value) Then Return Windows.Media.Brushes.Black
		Return Windows.Media.Brushes.Gray

	End Function

	Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

		Throw New NotImplementedException()

	End Function

End Class

Public Class TG_Inverse_Boolean_To_Visibility_Converter
	Implements System.Windows.Data.IValueConverter

	Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

		' True collapses the element; False or Nothing leaves it visible.
		If CBool(value) Then Return Windows.Visibility.Collapsed
		Return Windows.Visibility.Visible

	End Function

	Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

		Throw New NotImplementedException()

	End Function

End Class

Public Class TG_Visibility_To_Bool_Converter
	Implements System.Windows.Data.IValueConverter

	Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

		' Only Visible maps to True; Hidden and Collapsed both give False.
		Return value = Windows.Visibility.Visible

	End Function

	Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

		Throw New NotImplementedException()

	End Function

End Class

Public Class TG_EnumToBooleanConverter
	Implements System.Windows.Data.IValueConverter

	Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

		' Without a value or a parameter there is nothing to compare, so the result is False.
		If value Is Nothing OrElse parameter Is Nothing Then
			Return False
		End If

		Dim valueType As Type = value.GetType()
		Dim underlyingType As Type = Nullable.GetUnderlyingType(valueType)

		If underlyingType IsNot Nothing Then
			valueType = underlyingType
		End If

		' The parameter text is parsed as a member name of the value's own enum type, so Mode.Fast
		' with parameter "Fast" gives True; a name that is not a member makes Enum.Parse throw.
		Return value.Equals([Enum].Parse(valueType, parameter.ToString()))

	End Function

	Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

		' Only a True value writes back, so when a radio button is unchecked the source keeps the
		' value written by the option that became checked.
		If Not TypeOf value Is Boolean OrElse CBool(value) = False Then
			Return Windows.Data.Binding.DoNothing
		End If

		If parameter Is Nothing Then
			Return Windows.Data.Binding.DoNothing
		End If

		Dim valueType As Type = targetType
		' Nullable target types are unwrapped, so a Mode? source property receives the Mode member
		' named by the parameter.
		Dim underlyingType As Type = Nullable.GetUnderlyingType(targetType)

		If underlyingType IsNot Nothing Then
			valueType = underlyingType
		End If

		Return [Enum].Parse(valueType, parameter.ToString())

	End Function

End Class

Public Class TG_EnumEqualsToBoolConverter
	Implements System.Windows.Data.IValueConverter

	Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert

		If value Is Nothing OrElse parameter Is Nothing Then
			Return False
		End If

		Dim valueType As Type = value.GetType()
		Dim underlyingType As Type = Nullable.GetUnderlyingType(valueType)

		If underlyingType IsNot Nothing Then
			valueType = underlyingType
		End If

		' Same comparison as TG_EnumToBooleanConverter.Convert, but this class has no usable
		' ConvertBack.
		Dim enumValue As Object = [Enum].Parse(valueType, parameter.ToString())

		Return value.Equals(enumValue)

	End Function

	Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack

		Throw New NotImplementedException()

	End Function

End Class

Public Class TG_BoolAndBool_To_Bool_MConverter
	Implements System.Windows.Data.IMultiValueConverter

	Public Function Convert(ByVal values As Object(), ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert

		Try

			If values.Length = 3 Then
				' Exactly three values are all combined; any other count uses only the first two.
				' The operators are late-bound and not short-circuited, and with Integer operands
				' they work bitwise, so 1 And 2 gives 0.
				Return values(0) And values(1) And values(2)
			Else
				Return values(0) And values(1)
			End If

		Catch ex As Exception
			' Fewer than two values, or operands that cannot be combined, end here as False.
			Return False
		End Try

	End Function

	Public Function ConvertBack(ByVal value As Object, ByVal targetTypes As Type(), ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack

		Throw New NotImplementedException()

	End Function

End Class

Public Class TG_BoolOrBool_To_Bool_MConverter
	Implements System.Windows.Data.IMultiValueConverter

	Public Function Convert(ByVal values As Object(), ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert

		Try

			If values.Length = 3 Then
				' Follows the same counting rule as the And converter: three values are all used,
				' otherwise only the first two.
				Return values(0) Or values(1) Or values(2)
			Else
				Return values(0) Or values(1)
			End If

		Catch ex As Exception
			Return False
		End Try

	End Function

	Public Function ConvertBack(ByVal value As Object, ByVal targetTypes As Type(), ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack

		Throw New NotImplementedException()

	End Function

End Class

Public Class TG_BoolAndBool_To_Visibility_MConverter
	Implements System.Windows.Data.IMultiValueConverter

	Public Function Convert(ByVal values As Object(), ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert

		Try

			If values.Length = 3 Then
				' CBool turns the combined result into Visible when True and Collapsed when False.
				If CBool(values(0) And values(1) And values(2)) Then
					Return Windows.Visibility.Visible
				Else
					Return Windows.Visibility.Collapsed
				End If
			Else
				If CBool(values(0) And values(1)) Then
					Return Windows.Visibility.Visible
				Else
					Return Windows.Visibility.Collapsed
				End If
			End If

		Catch ex As Exception
			' On failure the element is shown, while the boolean And converter returns False in
			' the same case.
			Return Windows.Visibility.Visible
		End Try

	End Function

	Public Function ConvertBack(ByVal value As Object, ByVal targetTypes As Type(), ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack

		Throw New NotImplementedException()

	End Function

End Class
