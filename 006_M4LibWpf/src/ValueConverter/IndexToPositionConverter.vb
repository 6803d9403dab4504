' Maps a zero-based index to a one-based position for display and back again by adding or
' subtracting one. Any value that is not an Integer raises a StandardException in either
' direction.
Imports System.Windows.Data
Imports GALNOTIA.Exceptions

Namespace ValueConverter
Public Class IndexToPositionConverter
  Implements Windows.Data.IValueConverter

#Region "Implementation of IValueConverter"
  Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
    Dim position As Integer
    If TypeOf value Is Integer Then
      position = CInt(value)
      ' Example: index 0 becomes position 1.
      position += 1
    Else
      Throw New StandardException("Value is not Integer.")
    End If
    Return position
  End Function

  Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
    Dim index As Integer
    If TypeOf value Is Integer Then
      index = CInt(value)
      ' Inverse of Convert: position 1 becomes index 0, and position 0 gives -1.
      index -= 1
    Else
      Throw New StandardException("Value is not Integer.")
    End If
    Return index
  End Function
#End Region

End Class
End Namespace
