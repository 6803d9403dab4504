' Lock tables M4EditLock and M4OpenLock; M4EditLock is zero.
Namespace DataAdapter
    Public Enum LockTable
        M4EditLock
        M4OpenLock
    End Enum
End Namespace
