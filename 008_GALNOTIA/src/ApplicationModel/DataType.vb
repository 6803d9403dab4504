' Column data kinds numbered from 1, so AutoIncrementData is 1, ImagePathData is 10 and no member
' is 0.
Namespace ApplicationModel
    Public Enum DataType
        AutoIncrementData = 1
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
