' Validation outcome whose IsValid starts False and whose inherited NoSaving is set True on
' creation.
Imports System.Runtime.Serialization
Imports GALNOTIA.EmployModel

Namespace ApplicationModel
    <DataContract()>
    Public Class DataValidationResult
        Inherits ValidationResult

        Sub New()
            NoSaving = True
        End Sub
        Public IsValid As Boolean

    End Class
End Namespace
