Imports GALNOTIA.Tools

Namespace ValueConverter
''' <summary>
''' Very simple and standard IValueConverter implementaton but there is not implemented ConvertBack method.
''' The type of value must be string.
''' </summary>
Public Class ResourceKeyConverter
  Implements Windows.Data.IValueConverter

  Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    Dim resource As Object
    ' Value maight be null or different type of string, in this case just return Unset value 
    ' and act as nothing happens
    If value Is Nothing Then Return Windows.DependencyProperty.UnsetValue

    ' Any non-null value is used through its ToString text, so the key need not be a String.
    resource = GALNOTIA.Tools.Resources.GetResource(value.ToString)

    ' Not found resource
    If resource Is Nothing Then Return Windows.DependencyProperty.UnsetValue
    Return resource
  End Function

  Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    ' Returning UnsetValue leaves the source unchanged in a two-way binding.
    Return Windows.DependencyProperty.UnsetValue
  End Function

End Class

End Namespace
