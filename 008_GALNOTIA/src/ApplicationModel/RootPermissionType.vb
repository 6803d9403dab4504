' Root permission Yes, No or Roles, with Yes as the zero default.
Namespace ApplicationModel
    Public Enum RootPermissionType
        Yes
        No
        Roles
    End Enum
End Namespace
