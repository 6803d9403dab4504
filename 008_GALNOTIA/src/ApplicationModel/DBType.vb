' Database engines MySql, MsSQL and Oracle; MySql is the zero default.
Namespace ApplicationModel
    Public Enum DBType
        MySql
        MsSQL
        Oracle
    End Enum
End Namespace
