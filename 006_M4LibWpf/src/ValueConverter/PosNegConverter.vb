Imports System.Windows.Data
Imports GALNOTIA.Exceptions

Namespace ValueConverter

''' <summary>
''' Simple converter to change value from t to f (true or false).
''' This is useful when there is the need to bound property from GALNOTIA to
''' a Control like buttons
''' </summary>
''' <remarks>
''' Useful only when its want to bound value in GALNOTIA dataset to a control like Button
''' </remarks>
Public Class PosNegConverter
	Implements Windows.Data.IValueConverter

#Region "Implementation of IValueConverter"
	''' <summary>
	''' Negation is its own inverse, so ConvertBack does the same step and a two-way binding
	''' round-trips.
	''' </summary>
	Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
		Dim bValue As Boolean

		' Nothing or any non-Boolean throws, so the bound value must never be null.
		If TypeOf value Is Boolean Then
			bValue = CBool(value)
		Else
			Throw New StandardException("Value is not Boolean.")
		End If

		Return Not bValue
	End Function

	Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
		Dim bValue As Boolean

		If TypeOf value Is Boolean Then
			bValue = CBool(value)
		Else
			Throw New StandardException("Value is not Boolean.")
		End If

		Return Not bValue
	End Function
#End Region

End Class
End Namespace
