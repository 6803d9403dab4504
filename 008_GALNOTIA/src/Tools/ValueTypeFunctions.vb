' Compares two values by their ToString text, counting Nothing as "". Nothing and "" are equal,
' and Integer 1 equals string "1". Decimal 1.0 (text "1.0") and Integer 1 differ.
Namespace Tools
  Public Class ValueTypeFunctions

    Public Shared Function ValuesAreDifferent(value1 As Object, value2 As Object) As Boolean
      Dim result As Boolean
      Dim value1String As String = ""
      Dim value2String As String = ""

      If value1 Is Nothing AndAlso value2 Is Nothing Then
        result = False
      Else
        If value1 IsNot Nothing Then value1String = value1.ToString
        If value2 IsNot Nothing Then value2String = value2.ToString

        If value1String = value2String Then
          result = False
        Else
          result = True
        End If
      End If

      Return result
    End Function

  End Class
End Namespace
