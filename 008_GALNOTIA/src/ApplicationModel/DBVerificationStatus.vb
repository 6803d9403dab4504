' Results of verifying a database element; Added is zero, so unset values read Added.
Namespace ApplicationModel
    Public Enum DBVerificationStatus
        Added
        Changed
        NotNeeded
        Verified
        Refuted
        ExceptionVerifying
    End Enum
End Namespace
