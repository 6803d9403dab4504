' Application kinds BackOffice, Creator and WebClient; BackOffice is the zero default.
Namespace ApplicationModel
    Public Enum M4AppType
        BackOffice
        Creator
        WebClient
    End Enum
End Namespace
