' Looks up a resource string for a bound String value, using a binding parameter made of two parts
' separated by '|'. A null value is treated as an empty string. A value that is not a String, or a
' parameter that is missing, not a String or not in two parts, raises a StandardException.
' Converting back only throws.
Imports GALNOTIA.Exceptions
Imports GALNOTIA.Tools

Namespace ValueConverter
''' <summary>
''' IValueConverter implementaton but there is not implemented ConvertBack method.
''' The type of value and parameter must be string.
''' </summary>
Public Class StringResourceConverter
  Implements Windows.Data.IValueConverter

#Region "Public variables"
#End Region

#Region "Implementation of IValueConverter"
  Public Function Convert(ByVal value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
    Dim stringValue As String
    If value Is Nothing Then
      stringValue = ""
    Else
      If TypeOf value Is String Then
        stringValue = CStr(value)
      Else
        Throw New StandardException("Value is not a String.")
      End If
    End If

    If parameter Is Nothing Then Throw New StandardException("Parameter is nothing")
    If TypeOf parameter Is String = False Then Throw New StandardException("Parameter is not a String.")
    Dim param As String = CType(parameter, String)
    ' Example: "A|B" splits into "A" and "B", while "A" or "A|B|C" fails the count check below.
    Dim temp() As String = param.Split("|")

    If temp.Length <> 2 Then Throw New StandardException("Parameters count is not 2.")
    ' The two parameter parts and then the value are passed to Resources.GetString in that order.
    Return GALNOTIA.Tools.Resources.GetString(temp(0), temp(1), stringValue)
  End Function

  Public Function ConvertBack(ByVal value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
    Throw New NotImplementedException("ConvertBack not implemented for ColorKeyConverter.")
  End Function

#End Region

End Class
End Namespace
