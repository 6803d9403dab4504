' Severity levels Info (0), Warning (1) and Exception (2).
Namespace Exceptions
    Public Enum ExceptionSeverity
        Info
        Warning
        Exception
    End Enum
End Namespace
