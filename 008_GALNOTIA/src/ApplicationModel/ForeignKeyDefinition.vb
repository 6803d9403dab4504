' Like ForeignKey but led by Undefined, so each shared name sits one higher (Restricted is 2 here,
' 1 there).
Namespace ApplicationModel
    Public Enum ForeignKeyDefinition
        Undefined
        None
        Restricted
        Cascade
    End Enum
End Namespace
