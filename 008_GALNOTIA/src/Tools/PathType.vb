' Path kinds Absolute (0) and Relative (1).
Namespace Tools
    Public Enum PathType
        Absolute
        Relative
    End Enum
End Namespace
