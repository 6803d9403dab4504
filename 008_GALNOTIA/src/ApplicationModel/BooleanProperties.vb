' Normalizes a value before boolean validation: the text "0" and "1" become False and True, other
' text that Boolean.TryParse accepts becomes that Boolean, and anything else is passed on
' unchanged for the shared check to reject or accept.
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization
Namespace ApplicationModel
<DataContract()>
Public Class BooleanProperties
    Inherits NullableDataProperties

    Public Overrides Function Validate(ByRef value As Object, targetIsMandatory As Boolean) As DataValidationResult
        If value IsNot Nothing Then
            If value.ToString = "0" Then
                value = False
            ElseIf value.ToString = "1" Then
                value = True
            Else
                Dim boolVal As Boolean
                If Boolean.TryParse(value.ToString, boolVal) Then value = boolVal
            End If
        End If
        ' Nothing stays Nothing, so the field's NotNull setting decides whether an empty value
        ' passes.
        Return BasicValidation(value, GetType(Boolean), targetIsMandatory)
    End Function

End Class
End Namespace
