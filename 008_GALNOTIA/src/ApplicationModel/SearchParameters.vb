Imports System.Collections.Generic
Imports GALNOTIA.DBInterface
Imports GALNOTIA.ApplicationModel

Namespace ApplicationModel

    ''' <summary>
    ''' Implement this abstract class to create custom search parameters. Add to ClassDefinition with SearchParameters RequiredType and bind to SearchParameterField.
    ''' </summary>
    Public MustInherit Class CustomSearchParameters
        Implements ICustomSearchParameters

        ''' <summary>
        ''' Validate values that are returned by GetParameters for given SearchParameterField.
        ''' </summary>
        ''' <param name="value">Value to be validated.</param>
        ''' <param name="searchParameterField">SearchParameterField that is evaluated.</param>
        ''' <remarks>Override this method only if validation is required. Default implementation calls DataProperties.Test of ParameterDataField.</remarks>
        Public Overridable Sub ValidateInput(value As Object, searchParameterField As SearchParameterField) Implements ICustomSearchParameters.ValidateInput
            ' Default validation applies only when a ParameterDataField is bound; without one,
            ' every value passes.
            If searchParameterField.ParameterDataField IsNot Nothing Then
                searchParameterField.ParameterDataField.DataProperties.Test(value, False)
            End If
        End Sub

        ''' <summary>
        ''' Get parameters based on SearchParameterField.
        ''' </summary>
        ''' <param name="searchParameterField">SearchParameterField that provides data to setup SearchParameter.</param>
        ''' <returns>SearchParameters based on SearchParameterField.</returns>
        Public Function GetParameters(searchParameterField As SearchParameterField) As System.Collections.Generic.List(Of SearchParameter) Implements ICustomSearchParameters.GetParameters
            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' SearchParameter is the result of the GetParameters method of CustomSearchParameters. See DBInterface.Parameter for more information.
    ''' </summary>
    Public Class SearchParameter

#Region "Properties"

        ''' <summary>
        ''' Parameter.
        ''' </summary>
        Public Property Parameter As Parameter

        ''' <summary>
        ''' SQL for Parameter.
        ''' </summary>
        Public Property SQL As String

#End Region

    End Class

End Namespace
