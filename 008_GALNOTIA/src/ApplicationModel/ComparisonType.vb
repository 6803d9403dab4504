' Six comparison operators, from Equal (0) to SmallerOrEqualThan (5).
Namespace ApplicationModel
    Public Enum ComparisonType
        Equal
        Unequal
        BiggerThan
        BiggerOrEqualThan
        SmallerThan
        SmallerOrEqualThan
    End Enum
End Namespace
