' Helpers that compare and convert nullable date and time values. Two Nothing values count as
' equal, and conversions return Nothing instead of throwing when a value cannot be read as a date
' or time span.
Option Strict On

Namespace Tools
Public Class DateTimeFunctions

    ''' <summary>
    ''' The result is True when exactly one side is Nothing or when both hold different values. It
    ''' is False when both are Nothing or when the values are equal.
    ''' </summary>
    Public Shared Function ValuesAreDifferent(ByVal value1 As Date?, ByVal value2 As Date?) As Boolean
        If value1.HasValue <> value2.HasValue Then
            'Any is nothing, but not both
            Return True
        ElseIf Not value1.HasValue Then
            'both are nothing
            Return False
        ElseIf value1.Value = value2.Value Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Applies the same rules as the Date overload, here to time spans.
    ''' </summary>
    Public Shared Function ValuesAreDifferent(ByVal value1 As TimeSpan?, ByVal value2 As TimeSpan?) As Boolean
        If value1.HasValue <> value2.HasValue Then
            'Any is nothing, but not both
            Return True
        ElseIf Not value1.HasValue Then
            'both are nothing
            Return False
        ElseIf value1.Value = value2.Value Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Shared Function ToNullableTimeSpan(ByVal value As Object) As TimeSpan?
        If value Is Nothing Then
            Return Nothing
        ElseIf TypeOf value Is TimeSpan? Then
            Return CType(value, TimeSpan?)
        Else
            Dim parsedTimeSpan As TimeSpan
            ' Any other object, strings included, is parsed from its ToString text using the
            ' current culture. For example, "01:30:00" gives 1 hour 30 minutes, and text that does
            ' not parse gives Nothing.
            If TimeSpan.TryParse(value.ToString, parsedTimeSpan) Then
                Return parsedTimeSpan
            Else
                Return Nothing
            End If
        End If
    End Function

    Public Shared Function ToNullableDateTime(ByVal value As Object) As Date?
        If value Is Nothing Then
            Return Nothing
        ElseIf TypeOf value Is DateTime? Then
                Return CType(value, DateTime?)
        Else
            Dim parsedDateTime As DateTime
            ' Parsing follows the current culture's date format, so the same text can give
            ' different results, or fail, on machines with different cultures.
            If DateTime.TryParse(value.ToString, parsedDateTime) Then
                Return parsedDateTime
            Else
                Return Nothing
            End If
        End If
    End Function

    Public Shared Function ToNullableDate(ByVal value As Object) As DateTime?
        If value Is Nothing Then
            Return Nothing
        ElseIf TypeOf value Is DateTime? Then
            ' The time of day is dropped here and in the parsing branch below, so a value at 14:30
            ' comes back as midnight of the same day.
            Dim date1 = CType(value, DateTime?)
            If date1.HasValue Then
                Return date1.Value.Date
            Else
                Return Nothing
            End If
        Else
            Dim parsedDateTime As DateTime
            If DateTime.TryParse(value.ToString, parsedDateTime) Then
                Return parsedDateTime.Date
            Else
                Return Nothing
            End If
        End If
    End Function

End Class
End Namespace
