' Wraps one user as a checkbox for a given group, mirroring whether the group's AssignedUsers
' holds that user. The constructor reads the current membership. Toggling IsChecked adds the user
' to AssignedUsers or removes it.
Imports GALNOTIA.ApplicationModel
Imports System.ComponentModel

''' <summary>
''' Represents GroupUser objects for a given UserGroup object. 
''' </summary>
Public Class GroupUserView
  Implements INotifyPropertyChanged

  Private parentGroup As UserGroup

  Public Sub New(groupUser As GroupUser, parentGroup As UserGroup)
    If groupUser Is Nothing Then Throw New ArgumentNullException("groupUser")
    If parentGroup Is Nothing Then Throw New ArgumentNullException("parentGroup")
    Me.parentGroup = parentGroup
    Me.GroupUser = groupUser
    ' The backing field starts False, so only the True case runs the setter. The user is already
    ' assigned, so nothing is added.
    If parentGroup.AssignedUsers.Contains(groupUser) Then
      IsChecked = True
    Else
      IsChecked = False
    End If
  End Sub

  Public Property GroupUser As GroupUser

  Private _IsChecked As Boolean
  Public Property IsChecked As Boolean
    Get
      Return _IsChecked
    End Get
    Set(value As Boolean)
      If _IsChecked <> value Then
        _IsChecked = value
        ' Listeners are notified before AssignedUsers is updated, and there is no check here that
        ' could reject a change.
        RaisePropertyChanged("IsChecked")
        If _IsChecked Then
          ' The Contains guards keep AssignedUsers free of duplicates and avoid removing a user
          ' who is not present.
          If Not parentGroup.AssignedUsers.Contains(GroupUser) Then parentGroup.AssignedUsers.Add(GroupUser)
        Else
          If parentGroup.AssignedUsers.Contains(GroupUser) Then parentGroup.AssignedUsers.Remove(GroupUser)
        End If
      End If
    End Set
  End Property

#Region "INotifyPropertyChanged"     ' ========================================================================================================

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
  ''' <summary>
  ''' Raises Event PropertyChanged.
  ''' </summary>
  Protected Sub RaisePropertyChanged(ByVal propertyName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
  End Sub

#End Region

End Class
