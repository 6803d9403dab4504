' Target of a search result: EmployList (0) or Export (1).
Namespace ApplicationModel
    Public Enum SearchResultType
        EmployList
        Export
    End Enum
End Namespace
