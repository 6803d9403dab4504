Option Strict On

Namespace Tools
Public Class IntegerFunctions

    Public Shared Function NumberOfDigits(ByVal value As Integer?) As Integer
        ' Widens to Long so both overloads share one implementation.
        Return NumberOfDigits(CType(value, Long?))
    End Function

    ''' <summary>
    ''' A missing value counts as zero digits, while the value 0 itself counts as one digit.
    ''' </summary>
    Public Shared Function NumberOfDigits(ByVal value As Long?) As Integer
        If Not value.HasValue Then Return 0
        ' The sign is dropped before counting, for example -120 gives 3.
        If value < 0 Then
            value = value * -1
        End If
        Return value.ToString.Length
    End Function

    Public Shared Function ToNullableInteger(ByVal value As Object) As Integer?
        If value Is Nothing Then
            Return Nothing
        ElseIf TypeOf value Is Integer? Then
            Return CType(value, Integer?)
        Else
            Dim tmpInteger As Integer
            ' Other values are parsed from their text, so "42" gives 42, while "4.2" or a Long
            ' beyond Integer range gives Nothing.
            If Integer.TryParse(value.ToString, tmpInteger) Then
                Return tmpInteger
            Else
                Return Nothing
            End If
        End If
    End Function
End Class
End Namespace
