' Names the outcomes a component can report: saved, saved as new, or deleted.
Namespace Client

    Public Enum EmployComponentEvent
        Saved
        SavedNew
        Deleted
    End Enum
End Namespace
