' Whether something is defined, undefined or defined with conditions; Defined is zero.
Namespace ApplicationModel
    Public Enum IsDefinedType
        Defined
        Undefined
        DefinedWithConditions
    End Enum
End Namespace
