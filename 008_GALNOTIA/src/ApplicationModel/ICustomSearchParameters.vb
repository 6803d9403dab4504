' Custom search hook: ValidateInput checks a raw value for a field, and GetParameters turns the
' field into a list of SearchParameter.
Namespace ApplicationModel
    Public Interface ICustomSearchParameters

        Sub ValidateInput(value As Object, searchParameterField As SearchParameterField)
        Function GetParameters(searchParameterField As SearchParameterField) As List(Of SearchParameter)

    End Interface
End Namespace
