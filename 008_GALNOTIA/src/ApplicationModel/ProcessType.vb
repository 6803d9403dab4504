' Seven operation kinds, from Read (0) to History (6).
Namespace ApplicationModel
    Public Enum ProcessType
        Read
        Write
        Add
        Delete
        Search
        Export
        History
    End Enum
End Namespace
