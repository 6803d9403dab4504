Imports GALNOTIA.Exceptions

Namespace EmployElements

    ''' <summary>Refuses a save while fields that the database requires have no value.</summary>
    Public Class NotNullableFieldsException
        Inherits StandardException

        Public Sub New(notNullableFields As List(Of String))
            MyBase.New(Tools.Resources.GetString("ExprFollowingFieldsMandatoryColon") & " " & String.Join(", ", notNullableFields))
            Me.NotNullableFields = notNullableFields
        End Sub

        ''' <summary>The headers of the fields without a value.</summary>
        Public ReadOnly Property NotNullableFields As List(Of String)

    End Class

    ''' <summary>Refuses a save, close or delete because of blocking validation results.</summary>
    Public Class ValidationException
        Inherits StandardException

        Public Sub New(validationResults As ValidationResults)
            MyBase.New(String.Join(vbCrLf, validationResults.Select(Function(result) result.Header & ": " & result.Message)))
            Me.ValidationResults = validationResults
        End Sub

        Public ReadOnly Property ValidationResults As ValidationResults

    End Class

    Public Class PermissionException
        Inherits StandardException

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

    End Class

    ''' <summary>Refuses a delete while other records refer to the record.</summary>
    Public Class ReferenceException
        Inherits StandardException

        Public Sub New(referenceData As ReferenceData)
            MyBase.New(referenceData.EmployRow.Header & " has references to other records")
            Me.ReferenceData = referenceData
        End Sub

        Public ReadOnly Property ReferenceData As ReferenceData

    End Class

    ''' <summary>A stored record without edited fields has nothing to save.</summary>
    Public Class NoEditedFieldsException
        Inherits StandardException

        Public Sub New()
            MyBase.New(Tools.Resources.GetString("ExprNoEditedFields"))
        End Sub

    End Class

    ''' <summary>
    ''' The edits were dropped after the check: taking the edit lock reloads the record, and values
    ''' that another user saved in the meantime replace the edited ones.
    ''' </summary>
    Public Class NoEditedFieldsAfterReloadingException
        Inherits StandardException

        Public Sub New()
            MyBase.New(Tools.Resources.GetString("ExprNoEditedFieldsAfterReloading"))
        End Sub

    End Class

End Namespace
