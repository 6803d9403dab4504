' Turns any value whose text parses as an Integer into that Integer, then validates it as an
' Integer with the not-null flag always set, the position where nullable types pass NotNull.
Imports System.Runtime.Serialization
Namespace ApplicationModel
<DataContract()>
Public Class AutoIncrementProperties
    Inherits DataProperties

    Public Overrides Function Validate(ByRef value As Object, targetIsMandatory As Boolean) As DataValidationResult
        Dim valInt As Integer
        If value IsNot Nothing AndAlso Integer.TryParse(value.ToString, valInt) Then value = valInt
        Return BasicValidation(value, GetType(Integer), True, targetIsMandatory)
    End Function

End Class
End Namespace
