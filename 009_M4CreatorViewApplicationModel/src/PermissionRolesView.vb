Imports GALNOTIA.ApplicationModel
Imports System.ComponentModel

''' <summary>
''' The view class to set roles to a permission. Provides a list of all defined roles with IsChecked property.
''' </summary>
Public Class PermissionRolesView
  Implements INotifyPropertyChanged

  Public ReadOnly Property PermissionRoles As PermissionRoles
  ''' <summary>
  ''' Built lazily by RoleViews and dropped by OnClose. Each dialog opening rebuilds it from the
  ''' current roles.
  ''' </summary>
  Private _RoleViews As List(Of PermissionRoleView)

  Sub New(permissionRoles As PermissionRoles)
    _PermissionRoles = permissionRoles
  End Sub

  Public ReadOnly Property RoleViews As List(Of PermissionRoleView)
    Get
      If _RoleViews Is Nothing Then _RoleViews = GetRoleViews()
      Return _RoleViews
    End Get
  End Property

  ''' <summary>
  ''' Provides a list of PermissionRoleView objects that have to be checked in the View and represents the roles the permission object contains.
  ''' Removes the roles from the PermissionRoles object that are not part of the AppModel.
  ''' </summary>
  Private Function GetRoleViews() As List(Of PermissionRoleView)
    GetRoleViews = New List(Of PermissionRoleView)()

    Dim view As PermissionRoleView
    Dim existing As Boolean
    For Each appRole In PermissionRoles.AppModel.Roles
      existing = PermissionRoles.Roles.RoleKeys.Contains(appRole.Key)
      If existing Then
        ' Uses the permission's own Role object, so the Contains and Remove calls in OK match
        ' it.
        view = New PermissionRoleView With {.Role = PermissionRoles.Roles.GetRole(appRole.Key)}
        view.IsChecked = True
      Else
        view = New PermissionRoleView With {.Role = appRole}
      End If
      GetRoleViews.Add(view)
    Next

    ' Obsolete roles are collected first so Roles is not changed while For Each enumerates it.
    Dim noAppRoles As New List(Of Role)
    For Each assignedRole In PermissionRoles.Roles
      If Not PermissionRoles.AppModel.Roles.RoleKeys.Contains(assignedRole.Key) Then noAppRoles.Add(assignedRole)
    Next
    For Each obsoleteRole In noAppRoles
      PermissionRoles.Roles.Remove(obsoleteRole)
    Next

  End Function

  Private Function GetHeader() As String
    Select Case PermissionRoles.Roles.Count
      Case 0
        GetHeader = "[No Role Selected]"
      Case 1
        GetHeader = "[1 Role Selected]"
      Case Else
        ' Example: with 3 roles the result is "[3 Roles Selected]".
        GetHeader = "[" & PermissionRoles.Roles.Count & " Roles Selected]"
    End Select
  End Function

  ''' <summary>
  ''' Summarizes a list of the selected roles.
  ''' </summary>
  Private _Header As String
  Public Property Header As String
    Get
      ' Cached after the first read. It is recomputed only in OK, so changes to Roles made
      ' elsewhere do not show.
      If _Header Is Nothing Then _Header = GetHeader()
      Return _Header
    End Get
    Set(value As String)
      If _Header <> value Then
        _Header = value
        RaisePropertyChanged("Header")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Shows Permission in dialog header.
  ''' </summary>
  Public ReadOnly Property HeaderDialog As String
    Get
      ' ProcessType is optional. Without it the text leaves the process type out.
      If PermissionRoles.PermissionBase.ProcessType IsNot Nothing Then
        Return "Roles for " & PermissionRoles.PermissionBase.ProcessType.ToString & " Permission for " & PermissionRoles.PermissionBase.TargetItem.Header
      Else
        Return "Roles for Permission for " & PermissionRoles.PermissionBase.TargetItem.Header
      End If
    End Get
  End Property

  ''' <summary>
  ''' Applies each check box to Roles without adding duplicates. Removal of roles outside the app
  ''' model, done when the views were built, stays in effect even after Cancel.
  ''' </summary>
  Public Sub OK()
    For Each roleView In RoleViews
      If roleView.IsChecked Then
        If Not PermissionRoles.Roles.Contains(roleView.Role) Then PermissionRoles.Roles.Add(roleView.Role)
      Else
        If PermissionRoles.Roles.Contains(roleView.Role) Then PermissionRoles.Roles.Remove(roleView.Role)
      End If
    Next
    Header = GetHeader()
    OnClose()
  End Sub

  Public Sub Cancel()
    OnClose()
  End Sub

  Private Sub OnClose()
    _RoleViews = Nothing
  End Sub

#Region "INotifyPropertyChanged"     ' ========================================================================================================

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
  ''' <summary>
  ''' Raises Event PropertyChanged.
  ''' </summary>
  Protected Overridable Sub RaisePropertyChanged(ByVal propertyName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
  End Sub
#End Region

End Class
