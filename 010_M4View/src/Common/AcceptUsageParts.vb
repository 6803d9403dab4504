' Three selectable parts: two numbered parts and a link title.
Namespace Common
    Public Enum AcceptUsageParts
        Part1
        Part2
        LinkTitle
    End Enum
End Namespace
