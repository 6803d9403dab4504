' Outcomes of creating or checking database objects; Undefined is last, so the zero default is
' Added, not Undefined.
Namespace ApplicationModel
    Public Enum DBStatus
        Added
        Changed
        NotNeeded
        Created
        WillBeCreatedWithFirstColumn
        Altered
        CreationAborted
        Verified
        Refuted
        NegativeResultIgnored
        Exception
        Undefined
    End Enum
End Namespace
