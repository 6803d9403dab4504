' Kinds of named database objects, from Index (0) to Trigger (5).
Namespace DBInterface
    Public Enum IdentifierType
        [Index]
        PrimaryKey
        ForeignKey
        DefaultConstraint
        Sequence
        Trigger
    End Enum
End Namespace
