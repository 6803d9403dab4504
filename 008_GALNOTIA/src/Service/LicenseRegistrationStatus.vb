' License registration outcomes; None is zero, distinct from NotRequired and NotFound.
Namespace Service
    Public Enum LicenseRegistrationStatus
        None
        NotRequired
        NotFound
        NotRegistered
        RegisteredSelf
        RegisteredForeign
        NoValidation
    End Enum
End Namespace
