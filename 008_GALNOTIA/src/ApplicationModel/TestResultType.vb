' Test outcomes NotFound, NotPassed and Passed; NotFound is the zero default.
Namespace ApplicationModel
    Public Enum TestResultType
        NotFound
        NotPassed
        Passed
    End Enum
End Namespace
