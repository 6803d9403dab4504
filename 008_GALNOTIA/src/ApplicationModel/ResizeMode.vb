' Resize options; None (0) is kept distinct from NoResize (1).
Namespace ApplicationModel
    Public Enum ResizeMode
        None
        NoResize
        Minimize
        Resize
        ResizeWithGrip
    End Enum
End Namespace
