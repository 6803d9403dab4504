' Turns a bound enum value into the array of all members of its enum type. A ComboBox can then
' list the choices while its SelectedItem binds to the same property.
Imports System.Globalization
Imports System.Windows.Data
Namespace ValueConverter
Public Class EnumItemsSourceConverter : Implements IValueConverter

	'<ComboBox x:Name="Profile" ItemsSource="{Binding Path=SelectedItem.Profile,Converter={converters:EnumItemsSourceConverter},Mode=OneWay}" SelectedItem="{Binding Path=SelectedItem.Profile,Mode=TwoWay}" />
	Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object,
	 ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert

		' Null or non-enum input throws.
		Dim enumValue = TryCast(value, System.Enum)
		If enumValue Is Nothing Then
			Throw New Exception("Exception in M4LibWpf.ValueConverter.EnumItemsSourceConverter: Value is not an Enum.")
		End If
		' Example: any DayOfWeek value yields all seven DayOfWeek values, whichever one was
		' passed.
		Return enumValue.GetType().GetEnumValues()
	End Function

	Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object,
	 ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack

		Throw New NotImplementedException()
	End Function

End Class
End Namespace
