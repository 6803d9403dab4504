' Column index kinds, from None (0) to PrimaryKey (3).
Namespace ApplicationModel
    Public Enum IndexType
        None
        NotUnique
        Unique
        PrimaryKey
    End Enum
End Namespace
