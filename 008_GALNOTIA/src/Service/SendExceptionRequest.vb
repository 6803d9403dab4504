' Carries an exception report's creation date, address key and short, full and technical message
' text, with no behavior of its own.
Namespace Service
Public Class SendExceptionRequest
    Public Property CreateDate As Date
    Public Property AddressKey As String
    Public Property Message As String
    Public Property FullMessage As String
    Public Property TechnicalMessage As String
End Class
End Namespace
