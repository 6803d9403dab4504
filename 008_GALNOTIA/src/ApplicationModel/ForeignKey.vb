' Foreign key behavior None, Restricted or Cascade, with None as the zero default.
Namespace ApplicationModel
    Public Enum ForeignKey
        None
        Restricted
        Cascade
    End Enum
End Namespace
