' Decides whether the current or a given user gets a permission: PermissionType either grants it
' always (Yes), refuses it always (No), or compares roles (Roles). In Roles mode,
' HasRolesPermission returns PermissionOnRoleMatch as soon as any user role is among the assigned
' roles, and its inverse when none is. Header summarizes the mode and the number of selected roles
' for display. PermissionOnRoleMatch is stored inverted in a second data member so that its usual
' True value is not written.
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace ApplicationModel

    <DataContract()>
    Public Class RootPermission
        Inherits PermissionBase


        ''' <summary>
        ''' New permissions grant access (Yes), and a role match grants access unless this is
        ''' changed.
        ''' </summary>
        Private _PermissionType As RootPermissionType = RootPermissionType.Yes
        Private _PermissionOnRoleMatch As Boolean = True


        Sub New(targetItem As AppModelItem)
            MyBase.New(targetItem)
        End Sub

        ''' <summary>
        ''' The overload also sets the inherited ProcessType.
        ''' </summary>
        Sub New(targetItem As AppModelItem, processType As ProcessType)
            MyBase.New(targetItem)
            Me.ProcessType = processType
        End Sub

        ''' <summary>
        ''' Example: Roles mode with 3 selected roles and Title "Edit" gives "Edit [Roles - 3 Roles
        ''' Selected]"; 0 and 1 roles get their own wording.
        ''' </summary>
        <IgnoreDataMember>
        <Browsable(False)>
        Public Overrides ReadOnly Property Header As String
            Get
                Dim result As String
                Select Case Me.PermissionType
                Case RootPermissionType.Yes
                    result = "[Yes]"
                Case RootPermissionType.No
                    result = "[No]"
                Case RootPermissionType.Roles
                    Select Case Me.PermissionRoles.Roles.Count
                    Case 0
                        result = "[Roles - No Role Selected]"
                    Case 1
                        result = "[Roles - 1 Role Selected]"
                    Case Else
                        result = "[Roles - " & Me.PermissionRoles.Roles.Count & " Roles Selected]"
                    End Select
                Case Else
                    result = "[Not Defined]"
                End Select

                If Me.Title <> "" Then
                    result = Me.Title & " " & result
                End If
                Return result
            End Get
        End Property


        <DataMember(EmitDefaultValue:=False)>
        <Browsable(True), Category("RootPermission"), Description("Type of permission can be yes, no, or roles. If PermissionType is 'Roles' user must have at least one assigned role to get permission.")>
        Public Property PermissionType As RootPermissionType
            Get
                Return Me._PermissionType
            End Get
            Set(value As RootPermissionType)
                ' Notifications are raised only on an actual change, unlike the other setters in
                ' this class.
                If Me._PermissionType <> value Then
                    Me._PermissionType = value
                    RaisePropertyChanged("PermissionType")
                    RaisePropertyChanged("Header")
                End If
            End Set
        End Property


        ''' <summary>
        ''' Stores the negation, so with EmitDefaultValue:=False it is written only when
        ''' PermissionOnRoleMatch is False; reading it back sets the field to the inverse again.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False)>
        <Browsable(False)>
        Private Property PermissionOnRoleMatchData As Boolean
            Get
                Return Not _PermissionOnRoleMatch
            End Get
            Set(value As Boolean)
                Me._PermissionOnRoleMatch = Not value
            End Set
        End Property

        <DataMember(EmitDefaultValue:=False)>
        <Browsable(True), Category("RootPermission"), Description("If 'PermissionType' is 'Roles' by default the permission is granted if user roles match at least one of the 'PermissionRoles', otherwise the permission is not granted. Uncheck 'PermissionOnRoleMatch' to reverse this rule.")>
        Public Property PermissionOnRoleMatch As Boolean
            Get
                Return Me._PermissionOnRoleMatch
            End Get
            Set(value As Boolean)
                Me._PermissionOnRoleMatch = value
                RaisePropertyChanged("PermissionOnRoleMatch")
                RaisePropertyChanged("Header")
            End Set
        End Property


        ''' <summary>
        ''' Uses the current user's roles from M4App.UserRoles.
        ''' </summary>
        Public Function HasPermission() As Boolean
            Return Me.HasPermission(M4App.UserRoles.ToList)
        End Function

        ''' <summary>
        ''' The selected PermissionRoles are copied into a list before comparison; Yes and No ignore
        ''' the roles entirely.
        ''' </summary>
        Public Function HasPermission(userRoles As List(Of Role)) As Boolean

            Select Case Me._PermissionType
            Case RootPermissionType.Yes
                Return True
            Case RootPermissionType.No
                Return False
            Case RootPermissionType.Roles
                Dim assignedRoles As New List(Of Role)
                For Each permissionRole As Role In Me.PermissionRoles.Roles
                    assignedRoles.Add(permissionRole)
                Next
                Return HasRolesPermission(userRoles, assignedRoles)
            Case Else
                Return False
            End Select

        End Function


        ''' <summary>
        ''' Caller-supplied assigned roles replace PermissionRoles; the null checks apply only in
        ''' Roles mode, so Yes and No accept Nothing.
        ''' </summary>
        Public Function HasPermission(userRoles As List(Of Role), assignedRoles As List(Of Role)) As Boolean

            Select Case Me._PermissionType
            Case RootPermissionType.Yes
                Return True
            Case RootPermissionType.No
                Return False
            Case RootPermissionType.Roles
                If userRoles Is Nothing Then
                    Throw New ArgumentNullException("userRoles")
                End If
                If assignedRoles Is Nothing Then
                    Throw New ArgumentNullException("assignedRoles")
                End If
                Return HasRolesPermission(userRoles, assignedRoles)
            Case Else
                Return False
            End Select

        End Function


        ''' <summary>
        ''' Example: user roles {A, B}, assigned {B}: a match returns PermissionOnRoleMatch (True by
        ''' default). User roles {C} or an empty list find no match and return the inverse, so with
        ''' PermissionOnRoleMatch False they are granted. Matching uses Role's equality through
        ''' List.Contains.
        ''' </summary>
        Private Function HasRolesPermission(userRoles As List(Of Role), assignedRoles As List(Of Role)) As Boolean
            For Each userRole As Role In userRoles
                If assignedRoles.Contains(userRole) Then
                    Return PermissionOnRoleMatch
                End If
            Next
            Return Not PermissionOnRoleMatch
        End Function

    End Class

End Namespace
