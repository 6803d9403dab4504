' Chooses the DataTemplate for each search parameter from templates assigned to the public
' properties. A template registered in the component commons for the field's access key, column
' and data type takes priority. Otherwise, fields without selection items get a template by data
' type, and fields with selection items get the image or plain selection template. Any failure,
' including missing configuration, is logged and stored on the parameter view as its exception
' message, and ExceptionTemplate is returned instead of propagating the error.
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.Tools
Imports M4ComponentsView.EmployComponents
Imports M4ComponentsView.EmployElements
Imports M4View.Messaging
Imports System.Windows
Imports System.Windows.Controls


Namespace EmployElements

  Public Class SearchTemplateSelector
    Inherits DataTemplateSelector

    Public Property StringSearchTemplate As DataTemplate
    Public Property TimeSearchTemplate As DataTemplate
    Public Property DateSearchTemplate As DataTemplate
    Public Property DateTimeSearchTemplate As DataTemplate
    Public Property BooleanSearchTemplate As DataTemplate
    Public Property SelectionSearchTemplate As DataTemplate
    Public Property SelectionSearchImageTemplate As DataTemplate
    Public Property ExceptionTemplate As DataTemplate


    Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate
      Dim searchParameterView As SearchParameterView = Nothing

      ' A null item is rejected before the Try, so this exception reaches the caller rather than
      ' turning into the exception template.
      If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))

      Try
        searchParameterView = DirectCast(item, SearchParameterView)
        ' A parameter needs either a data field or defined custom search parameters; with neither,
        ' no template can be derived.
        If searchParameterView.SearchParameterField.ParameterDataField Is Nothing AndAlso searchParameterView.SearchParameterField.CustomSearchParameters.IsDefined = False Then
          Throw New GALNOTIA.Exceptions.StandardException("For the parameter " & searchParameterView.SearchParameterField.Header & " is no ParameterDataField or SearchParameterValidation defined.")
        End If

        Dim searchFieldTemplate As ISearchFieldTemplate
        Dim templateDataType As DataType? = searchParameterView.SearchParameterField.GetTemplateDataType

        If templateDataType.HasValue = False Then
          Throw New GALNOTIA.Exceptions.StandardException("For the parameter " & searchParameterView.SearchParameterField.Header & " is no data type defined.")
        End If

        ' Only parameters bound to a data field can have a registered template. Custom-parameter
        ' fields skip the lookup and fall through to the built-in choices.
        searchFieldTemplate = If(searchParameterView.SearchParameterField.ParameterDataField Is Nothing, Nothing, searchParameterView.ComponentCommons.SearchFieldTemplates.GetSearchFieldTemplate(searchParameterView.SearchParameterField.AccessNode.AccessKey, searchParameterView.SearchParameterField.ParameterDataField.ColumnName, searchParameterView.SearchParameterField.ParameterDataField.DataType))

        If searchFieldTemplate IsNot Nothing Then
          Return searchFieldTemplate.GetDataTemplate(searchParameterView)

        ElseIf searchParameterView.SearchParameterField.SelectionItems Is Nothing Then

          templateDataType = searchParameterView.SearchParameterField.GetTemplateDataType

          ' Auto-increment, integer, string and decimal values are all entered as text, so they
          ' share the string template.
          If templateDataType = DataType.AutoIncrementData OrElse templateDataType = DataType.IntegerData OrElse templateDataType = DataType.StringData OrElse templateDataType = DataType.DecimalData Then
            Return StringSearchTemplate

          ElseIf templateDataType = DataType.TimeData Then
            Return TimeSearchTemplate

          ElseIf templateDataType = DataType.DateData Then
            Return DateSearchTemplate

          ElseIf templateDataType = DataType.DateTimeData Then
            ' ShowDateOnly lets a DateTime field use the date-only template.
            If searchParameterView.SearchParameterField.ShowDateOnly = True Then
              Return DateSearchTemplate
            Else
              Return DateTimeSearchTemplate
            End If

          ElseIf templateDataType = DataType.BooleanData Then
            Return BooleanSearchTemplate

          Else
            Throw New GALNOTIA.Exceptions.StandardException("No template found for DataType " & searchParameterView.SearchParameterField.ParameterDataField.DataType & ".")
          End If

        ElseIf searchParameterView.SearchParameterField.SelectionList.HasImageHeader = True Then
          Return SelectionSearchImageTemplate

        Else
          Return SelectionSearchTemplate
        End If

      Catch ex As Exception
        LogManager.LogException("Exception in SearchTemplateSelector.SelectTemplate:" & vbCrLf & ex.Message, ex)
        ' searchParameterView is still Nothing if the cast itself failed, and only in that case is
        ' no message stored.
        If searchParameterView IsNot Nothing Then searchParameterView.ExceptionMessage = ex.Message
        Return ExceptionTemplate
      End Try

    End Function
  End Class

End Namespace
