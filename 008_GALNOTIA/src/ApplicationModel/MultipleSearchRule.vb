' Rule for repeated searches: Allow, Disallow or CloseExisting; Allow is zero.
Namespace ApplicationModel
    Public Enum MultipleSearchRule
        Allow
        Disallow
        CloseExisting
    End Enum
End Namespace
