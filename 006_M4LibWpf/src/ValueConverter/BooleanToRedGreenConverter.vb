Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media
Namespace ValueConverter
''' <summary>
''' Converts a Boolean into Green for true or Red for false. To reverse this 
''' use a second parameter of False in your binding which will make a boolean 
''' True become Red.
''' </summary>
Public Class BooleanToRedGreenConverter : Implements IValueConverter
	''' <summary>
	''' Returns a Color, not a Brush. A missing or non-Boolean parameter gives the normal mapping:
	''' True becomes ForestGreen. A Boolean False parameter swaps the colors. A XAML
	''' ConverterParameter="False" arrives as a String and does not swap them.
	''' </summary>
	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

		Dim bool As Boolean?
		If TypeOf value Is Boolean Then
			bool = CBool(value)
		Else
			' Any non-Boolean value, including Nothing, throws.
			Throw New GALNOTIA.Exceptions.StandardException($"Value is not Boolean.")
		End If
		Dim reverse As Boolean
		If TypeOf parameter Is Boolean Then
			reverse = CBool(parameter)
		Else
			reverse = True
		End If
		Dim output As Object

		If Not bool.HasValue Then
			output = CType(Application.Current.FindResource("OrangeLightBrush"), Color)
		Else
			If reverse = True Then
				If bool.Value = True Then
					output = Colors.ForestGreen
				Else
					output = Colors.Red
				End If
			Else
				If bool.Value = True Then
					output = Colors.Red
				Else
					output = Colors.ForestGreen
				End If
			End If
		End If

		Return output

	End Function

	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
		Throw New NotImplementedException($"ConvertBack not implemented for PosNegConverter.")

	End Function

End Class
End Namespace
