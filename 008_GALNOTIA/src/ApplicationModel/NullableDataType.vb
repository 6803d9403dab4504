' DataType with None added at zero, so each shared member has the same number as in DataType, for
' example AutoIncrementData is 1 in both.
Namespace ApplicationModel
    Public Enum NullableDataType
        None
        AutoIncrementData
        GUIDData
        StringData
        BooleanData
        IntegerData
        DecimalData
        DateTimeData
        DateData
        TimeData
        ImagePathData
    End Enum
End Namespace
