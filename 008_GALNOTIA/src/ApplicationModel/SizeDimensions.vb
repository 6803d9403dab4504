' Which dimensions are sized: None (0), WidthAndHeight, Height or Width.
Namespace ApplicationModel
    Public Enum SizeDimensions
        None
        WidthAndHeight
        Height
        Width
    End Enum
End Namespace
