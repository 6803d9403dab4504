' Holds a service call's outcome as an exception flag plus its message text.
Namespace Service
Public Class ServiceResult

    Public Property Exception As Boolean
    Public Property ExceptionMessage As String
End Class
End Namespace
