' Looks up a brush in the application resources, using the bound string as the resource key; it
' works in one direction only.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Namespace ValueConverter
''' <summary>
''' Binds the value to a named color definition in the global ResourceDictionary.
''' </summary>
Public Class ColorKeyConverter : Implements IValueConverter
	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

		Dim colorName = TryCast(value, String)
		If colorName Is Nothing Then
			Throw New GALNOTIA.Exceptions.StandardException("Value is not a String.")
		End If

		' FindResource throws when no resource has this key. The cast fails when the resource is
		' not a SolidColorBrush, for example a Color entry.
		Return CType(Application.Current.FindResource(colorName), Media.SolidColorBrush)
	End Function

	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
		Throw New NotImplementedException($"ConvertBack not implemented for ColorKeyConverter.")
	End Function
End Class
End Namespace
