Imports System.Windows.Data
Imports GALNOTIA.Exceptions

Namespace ValueConverter
''' <summary>
''' Parameter for VisibilityConverter choosing which Boolean state hides the element and how.
''' </summary>
Public Enum VisibilityConversionType
  ''' <summary>
  ''' if the bound value is true then return collapsed else visible
  ''' </summary>
  TrueToCollapsed
  ''' <summary>
  ''' if the bound value is true then return hidden else visible
  ''' </summary>
  TrueToHidden
  ''' <summary>
  ''' if the bound value is false then return collapsed else visible
  ''' </summary>
  FalseToCollapsed
  ''' <summary>
  ''' if the bound value is false then return hidden else visible
  ''' </summary>
  FalseToHidden

  TrueToCollapsedDefault
  TrueToHiddenDefault
  FalseToCollapsedDefault
  FalseToHiddenDefault

End Enum

Public Class VisibilityConverter
  Implements Windows.Data.IValueConverter

#Region "Implementation of IValueConverter"
  Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
    Dim bValue As Boolean
    If TypeOf value Is Boolean Then
      bValue = CBool(value)
    Else
      Throw New StandardException("Value is not Boolean.")
    End If

    ' A ConverterParameter written as plain text in XAML arrives as a String, not this enum, and
    ' takes the default branch; pass the enum with x:Static.
    If TypeOf parameter Is VisibilityConversionType Then
      Select Case CType(parameter, VisibilityConversionType)

        Case VisibilityConversionType.FalseToCollapsed
          ' Exit Select leads to Visible at the end; a member with no Case here ends there too.
          If bValue Then Exit Select
          Return Windows.Visibility.Collapsed 'if value is false then return collapsed


        Case VisibilityConversionType.TrueToCollapsed
          If bValue = False Then Exit Select
          Return Windows.Visibility.Collapsed 'if value is true then return collapsed

        ' Hidden keeps the element's layout space, while Collapsed removes it.
        Case VisibilityConversionType.FalseToHidden
          If bValue Then Exit Select
          Return Windows.Visibility.Hidden 'if value is false then return hidden


        Case VisibilityConversionType.TrueToHidden
          If bValue = False Then Exit Select
          Return Windows.Visibility.Hidden 'if value is true then return hidden

      End Select
    Else
      ' Default rule without an enum parameter: false collapses, true shows.
      If bValue = False Then Return Windows.Visibility.Collapsed
    End If

    Return Windows.Visibility.Visible
  End Function

  Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
    Throw New NotImplementedException("ConvertBack not implemented for VisibilityConverter.")
  End Function
#End Region

End Class
End Namespace
