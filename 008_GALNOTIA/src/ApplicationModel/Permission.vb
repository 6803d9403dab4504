' Permission stores one process's access rule as a type (Yes, No, Roles or None) plus two
' role-dependent outcomes, and evaluates it to True, False or Nothing. For Roles, the user's roles
' are checked against the assigned roles: any shared role applies PermissionTypeOnRoleMatch,
' otherwise PermissionTypeOnNoRoleMatch applies. Both outcomes keep nullable backing fields behind
' private serialized wrappers that leave their defaults, Yes and None, out of the stored data.
' PermissionRoles holds the assigned role list and prunes it when roles are deleted from the
' application model's role collection.
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace ApplicationModel

	<DataContract>
	Public Class Permission
		Inherits PermissionBase

		Public Sub New(targetItem As AppModelItem, processType As ProcessType)
			MyBase.New(targetItem)
			Me.ProcessType = processType
		End Sub

#Region "Properties"

		<IgnoreDataMember>
		<Browsable(False)>
		Public Overrides ReadOnly Property Header As String
			Get
				' Builds a bracketed display summary; for example type Roles with three assigned
				' roles and Title "Read" gives "Read [Roles - 3 Roles Selected]".
				' PermissionType.None has no case of its own and shows "[Not Defined]".
				Dim result As String
				Select Case PermissionType
					Case PermissionType.Yes
						result = "[Yes]"
					Case PermissionType.No
						result = "[No]"
					Case PermissionType.Roles
						Select Case PermissionRoles.Roles.Count
							Case 0
								result = "[Roles - No Role Selected]"
							Case 1
								result = "[Roles - 1 Role Selected]"
							Case Else
								result = "[Roles - " & PermissionRoles.Roles.Count & " Roles Selected]"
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

		<IgnoreDataMember()>
		<Browsable(False)>
		Public ReadOnly Property IsEmpty As Boolean
			Get
				' None is the unset state, the same value for which HasPermission returns Nothing.
				Return Me.PermissionType = PermissionType.None
			End Get
		End Property

#Region "Permission Type"

		Private _PermissionType As PermissionType = PermissionType.None
		<DataMember(EmitDefaultValue:=False)>
		<Browsable(True)>
		<Category("Permission")>
		<Description("Type of permission can be yes, no, roles or none. If PermissionType is 'None' the permission is inherited from parent items. If PermissionType is 'Roles' the permission depends on the assigned roles.")>
		Public Property PermissionType() As PermissionType
			Get
				Return _PermissionType
			End Get
			Set(value As PermissionType)
				' Assigning the current value raises nothing; a real change also refreshes Header,
				' whose text depends on the type.
				If _PermissionType <> value Then
					_PermissionType = value
					Me.RaisePropertyChanged("PermissionType")
					Me.RaisePropertyChanged("Header")
				End If
			End Set
		End Property

		Private _PermissionTypeOnRoleMatch As RolePermissionType?
		<DataMember(EmitDefaultValue:=False)>
		<Browsable(False)>
		Private Property PermissionTypeOnRoleMatchData() As Nullable(Of RolePermissionType)
			Get
				' A Nothing field makes this comparison Nothing, so the Else branch returns
				' Nothing as well. A stored No is therefore written as No, while Yes or an unset
				' field is written as Nothing and omitted.
				If _PermissionTypeOnRoleMatch = RolePermissionType.Yes Then
					Return Nothing
				Else
					Return _PermissionTypeOnRoleMatch
				End If
			End Get
			Set(value As Nullable(Of RolePermissionType))
				' When the member is absent from the data, the setter is not called and the field
				' stays Nothing, which the public getter also reports as Yes.
				If value Is Nothing Then
					' Must not be nothing
					_PermissionTypeOnRoleMatch = RolePermissionType.Yes
				Else
					_PermissionTypeOnRoleMatch = value
				End If
			End Set
		End Property

		<IgnoreDataMember()>
		<Browsable(True)>
		<Category("Permission")>
		<Description("If 'PermissionType' is 'Roles' and user roles match at least one of the 'PermissionRoles', 'PermissionTypeOnRoleMatch' is applied. Values are 'Yes' (default), 'No' or 'None'. If 'PermissionTypeOnRoleMatch' is 'None' the permission is inherited from parent items.")>
		Public Property PermissionTypeOnRoleMatch() As RolePermissionType
			Get
				If _PermissionTypeOnRoleMatch Is Nothing Then
					' Default value
					Return RolePermissionType.Yes
				Else
					Return _PermissionTypeOnRoleMatch.Value
				End If
			End Get
			Set(value As RolePermissionType)
				_PermissionTypeOnRoleMatch = value
				Me.RaisePropertyChanged("PermissionTypeOnRoleMatch")
				Me.RaisePropertyChanged("Header")
			End Set
		End Property

		Private _PermissionTypeOnNoRoleMatch As RolePermissionType?
		<DataMember(EmitDefaultValue:=False)>
		<Browsable(False)>
		Private Property PermissionTypeOnNoRoleMatchData() As Nullable(Of RolePermissionType)
			Get
				' Same scheme as the on-match wrapper, with None as the default that is left out
				' of the stored data.
				If _PermissionTypeOnNoRoleMatch = RolePermissionType.None Then
					Return Nothing
				Else
					Return _PermissionTypeOnNoRoleMatch
				End If
			End Get
			Set(value As Nullable(Of RolePermissionType))
				' Nothing maps to None, the no-match default.
				If value Is Nothing Then
					_PermissionTypeOnNoRoleMatch = RolePermissionType.None
				Else
					_PermissionTypeOnNoRoleMatch = value
				End If
			End Set
		End Property

		<IgnoreDataMember()>
		<Browsable(True)>
		<Category("Permission")>
		<Description("If 'PermissionType' is 'Roles' and user roles match none of the 'PermissionRoles', 'PermissionTypeOnNoRoleMatch' is applied. Values are 'Yes', 'No' or 'None' (default). If 'PermissionTypeOnNoRoleMatch' is 'None' the permission is inherited from parent items.")>
		Public Property PermissionTypeOnNoRoleMatch() As RolePermissionType
			Get
				If _PermissionTypeOnNoRoleMatch Is Nothing Then
					' Default value
					Return RolePermissionType.None
				Else
					Return _PermissionTypeOnNoRoleMatch.Value
				End If
			End Get
			Set(value As RolePermissionType)
				_PermissionTypeOnNoRoleMatch = value
				Me.RaisePropertyChanged("PermissionTypeOnNoRoleMatch")
			End Set
		End Property

#End Region

#End Region

#Region "HasPermission"

		' Overload; HasPermission with roles from User
		Public Function HasPermission() As Boolean?
			Return HasPermission(M4App.UserRoles)
		End Function

		' Overload; HasPermission with userroles
		Public Function HasPermission(userRoles As List(Of Role)) As Boolean?
			' Copies the assigned roles into a List(Of Role) so they can be passed to
			' HasRolesPermission. Unlike the overload that takes both lists, an unknown type
			' yields Nothing here instead of an exception.
			Select Case PermissionType
				Case PermissionType.None
					Return Nothing
				Case PermissionType.Yes
					Return True
				Case PermissionType.No
					Return False
				Case PermissionType.Roles
					Dim assignedRoles As New List(Of Role)
					Dim role As Role
					For Each role In Me.PermissionRoles.Roles
						assignedRoles.Add(role)
					Next
					Return HasRolesPermission(userRoles, assignedRoles)
				Case Else
					Return Nothing
			End Select
		End Function

		''' <summary>
		''' The role lists are checked for Nothing only when the type is Roles, since the other
		''' types never read them; for example type Yes with userRoles Nothing still returns True.
		''' </summary>
		Public Function HasPermission(userRoles As List(Of Role), assignedRoles As List(Of Role)) As Boolean?
			Select Case PermissionType
				Case PermissionType.None
					Return Nothing
				Case PermissionType.Yes
					Return True
				Case PermissionType.No
					Return False
				Case PermissionType.Roles
					If userRoles Is Nothing Then
						Throw New ArgumentNullException("userRoles")
					End If
					If assignedRoles Is Nothing Then
						Throw New ArgumentNullException("assignedRoles")
					End If
					Return HasRolesPermission(userRoles, assignedRoles)
				Case Else
					Throw New Exception("Permission.HasPermission - Unexpected PermissionType: " & Me.PermissionType.ToString)
			End Select

		End Function

		''' <summary>
		''' One shared role is enough, and the loop stops at the first user role found in
		''' assignedRoles. Example: user {Editor, Viewer} with assigned {Viewer} takes the on-match
		''' outcome (default Yes, so True), while user {Guest} takes the no-match outcome (default
		''' None, so Nothing). An empty userRoles list always takes the no-match branch.
		''' </summary>
		Private Function HasRolesPermission(userRoles As List(Of Role), assignedRoles As List(Of Role)) As Boolean?
			Dim role As Role
			For Each role In userRoles
				If assignedRoles.Contains(role) Then
					Return HasRolesPermission(Me.PermissionTypeOnRoleMatch)
				End If
			Next
			Return HasRolesPermission(Me.PermissionTypeOnNoRoleMatch)
		End Function

		''' <summary>
		''' Turns a role outcome into the three-state result, where Nothing leaves the decision to
		''' parent items.
		''' </summary>
		Private Function HasRolesPermission(permissionType As RolePermissionType) As Boolean?
			Select Case permissionType
				Case RolePermissionType.Yes
					Return True
				Case RolePermissionType.No
					Return False
				Case RolePermissionType.None
					Return Nothing
				Case Else
					Throw New Exception("Permission.HasRolesPermission - Unexpected RolePermissionType: " & permissionType.ToString)
			End Select
		End Function

#End Region

	End Class

	''' <summary>
	''' Holds the roles assigned to a permission and drops any that are deleted from the application
	''' model's role list.
	''' </summary>
	<DataContract()>
	Public Class PermissionRoles
		Inherits AppModelItem

#Region "New Properties"

		''' <summary>
		''' Back-reference to the owning permission, which is also passed to the base constructor.
		''' </summary>
		Private _PermissionBase As PermissionBase
		<DataMember()>
		<Browsable(False)>
		Public Property PermissionBase() As PermissionBase
			Get
				Return _PermissionBase
			End Get
			Set(value As PermissionBase)
				_PermissionBase = value
			End Set
		End Property

#End Region

		''' <summary>
		''' Intro runs both here and after deserialization because the serializer does not call this
		''' constructor, so a loaded object would otherwise never subscribe to role deletions.
		''' </summary>
		Public Sub New(ByVal permissionBase As PermissionBase)
			MyBase.New(permissionBase)
			Me.PermissionBase = permissionBase
			Intro()
		End Sub

		' Called during deserialization
		<OnDeserialized()>
		Private Sub OnDeserialized(context As StreamingContext)
			Intro()
		End Sub

		''' <summary>
		''' If no AppModel can be reached through the parent item, nothing is subscribed and deleted
		''' roles stay in this list.
		''' </summary>
		Private Sub Intro()
			Dim appModel As AppModel = Me.ParentItem.AppModel
			If Not appModel Is Nothing Then
				AddHandler appModel.Roles.CollectionChanged, AddressOf OnAppModelRolesCollectionChanged
			End If
		End Sub

		''' <summary>
		''' Matches are collected first and removed afterward because removing from _Roles while
		''' enumerating it would throw. Example: if roles A and B are deleted and this list holds A
		''' and C, only A is removed. Each removal fires CollectionChanged on _Roles, which is then
		''' reported as a Roles property change.
		''' </summary>
		Private Sub OnAppModelRolesCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
			Dim role As Role

			' Remove role from this.Roles when deleted from AppModel.Roles
			If Not e.OldItems Is Nothing AndAlso Not _Roles Is Nothing Then
				' Create a list with the roles to remove
				Dim removeRoles As New List(Of Role)
				For Each role In _Roles
					If e.OldItems.Contains(role) Then
						removeRoles.Add(role)
					End If
				Next
				' Remove from list
				For Each role In removeRoles
					_Roles.Remove(role)
				Next
			End If

		End Sub

		''' <summary>
		''' WithEvents moves the CollectionChanged subscription to whichever list the setter
		''' assigns.
		''' </summary>
		Private WithEvents _Roles As Roles
		<DataMember(EmitDefaultValue:=False)>
		<Category("PermissionRoles")>
		Public Property Roles() As Roles
			Get
				If _Roles Is Nothing Then
					_Roles = New Roles
				End If
				Return _Roles
			End Get
			Set(ByVal values As Roles)
				If Not _Roles Is values Then
					_Roles = values
					Me.RaisePropertyChanged("Roles")
				End If
			End Set
		End Property

		''' <summary>
		''' Item adds and removes inside the list are reported as a change of the Roles property
		''' itself.
		''' </summary>
		Private Sub OnRolesCollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _Roles.CollectionChanged
			Me.RaisePropertyChanged("Roles")
		End Sub

	End Class
End Namespace
