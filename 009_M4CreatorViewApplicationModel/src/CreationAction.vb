''' <summary>
''' Declares the database report kinds and the creation action outcomes; the first member of each
''' enum is its default (zero) value.
''' </summary>
Public Enum DBReportType
    Creation
    Verification
    StatusUpdatesSinceDate
End Enum

Public Enum CreationAction
    None
    IgnoreDiscrepant
    Created
    Altered
    Aborted
    NotNeeded
End Enum
