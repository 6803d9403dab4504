' Passes a nullable Double through in both directions. Convert returns UnsetValue for null or
' non-Double input, so the target falls back to its default value. ConvertBack returns Nothing
' instead.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Namespace ValueConverter
Public Class ImageSizeConverter : Implements IValueConverter

	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) _
					As Object Implements IValueConverter.Convert

		' A boxed Double? with a value is a plain boxed Double, which this test accepts; null
		' fails the test and falls through to UnsetValue.
		If TypeOf value Is Double? Then
			Dim maybeDouble = DirectCast(value, Double?)
			If maybeDouble.HasValue Then
				Return maybeDouble.Value
			Else
				Return DependencyProperty.UnsetValue
			End If
		End If
		Return DependencyProperty.UnsetValue

	End Function

	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) _
					As Object Implements IValueConverter.ConvertBack

		If TypeOf value Is Double? Then
			Dim maybeDouble = DirectCast(value, Double?)
			If maybeDouble.HasValue Then
				Return maybeDouble.Value
			Else
				Return Nothing
			End If
		End If
		Return Nothing

	End Function

End Class
End Namespace
