' Permission setting with None at zero, then Yes, No and Roles.
Namespace ApplicationModel
    Public Enum PermissionType
        None
        Yes
        No
        Roles
    End Enum
End Namespace
