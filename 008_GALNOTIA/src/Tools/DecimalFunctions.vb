' Helpers that count the digits of a decimal and convert objects to nullable decimals. Nothing
' counts as 0 digits.
Option Strict On

Namespace Tools
Public Class DecimalFunctions
    Public Shared Function NumberOfInteger(ByVal value As Decimal?) As Integer
        If Not value.HasValue Then Return 0
        ' Counts the digits of the integer part and ignores the sign. For example, -123.45 gives 3
        ' and 0.5 gives 1, because "0" is one digit. A value outside the range of Long throws an
        ' OverflowException.
        Dim l = CLng(Math.Truncate(value.Value))
        If l < 0 Then
            l = l * -1
        End If
        Return l.ToString(M4App.InvariantCulture).Length
    End Function

    Public Shared Function NumberOfDecimals(ByVal value As Decimal?) As Integer
        If Not value.HasValue Then Return 0
        Dim d = value.Value
        ' Counts the digits of the fractional part, including stored trailing zeros. For example,
        ' 12.340 leaves 0.340, whose text "0.340" is 5 characters long, minus 2 gives 3. A whole
        ' number gives "0", and Max clamps the result to 0.
        d = Math.Abs(Decimal.Subtract(d, Decimal.Truncate(d)))
        Return Math.Max(0, d.ToString(M4App.InvariantCulture).Length - 2) 'Remove "0Decimalseparatior"
    End Function

    Public Shared Function ToNullableDecimal(ByVal value As Object) As Decimal?
        If value Is Nothing Then
            Return Nothing
        ElseIf TypeOf value Is Decimal? Then
            Return CType(value, Decimal?)
        Else
            Dim tmpDecimal As Decimal
            ' Parsing uses the current culture, so the decimal separator expected in the text
            ' depends on the machine's settings.
            If Decimal.TryParse(value.ToString, tmpDecimal) Then
                Return tmpDecimal
            Else
                Return Nothing
            End If
        End If
    End Function

End Class
End Namespace
