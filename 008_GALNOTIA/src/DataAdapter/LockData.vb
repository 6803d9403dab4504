' Plain data holder for one lock record; both the start and alive dates are nullable.
Namespace DataAdapter

Public Class LockData

    Property M4ID As Guid
    Property SessionID As Guid
    Property IsSelfLock As Boolean
    Property UserName As String
    Property StartDate As Nullable(Of Date)
    Property AliveDate As Nullable(Of Date)

End Class

End Namespace
