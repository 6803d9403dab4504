' Role permission Yes, No or None; here Yes is zero, not None.
Namespace ApplicationModel
    Public Enum RolePermissionType
        Yes
        No
        None
    End Enum
End Namespace
