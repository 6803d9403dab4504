' States of a license period; None is zero, so an unset value reads as None.
Namespace App
    Public Enum LicensePeriodStatus
        None
        NotStarted
        Effective
        Expired
    End Enum
End Namespace
