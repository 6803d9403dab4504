' Undefined is zero, so an unset value reads as Undefined, not No.
Namespace Types
    Public Enum ThreeStateType
        Undefined
        Yes
        No
    End Enum
End Namespace
