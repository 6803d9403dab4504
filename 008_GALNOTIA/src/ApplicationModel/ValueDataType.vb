' Value kinds starting with GUIDData at 0, so their numbers differ from DataType's.
Namespace ApplicationModel
    Public Enum ValueDataType
        GUIDData
        StringData
        BooleanData
        IntegerData
        DecimalData
        DateData
        TimeData
    End Enum
End Namespace
