' Lock owner None, Self or Foreign, with None as zero.
Namespace EmployModel
    Public Enum LockType
        None
        Self
        Foreign
    End Enum
End Namespace
