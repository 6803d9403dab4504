' Only Restricted and Cascade, so Restricted is 0 here but 1 in ForeignKey.
Namespace ApplicationModel
    Public Enum ForeignKeyType
        Restricted
        Cascade
    End Enum
End Namespace
