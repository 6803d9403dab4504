' Presents an application model's user groups and users for editing, and keeps per-group views in
' step with the model collections they wrap. The constructor wraps each existing group in a
' ParentGroupView. The child-group and assigned-user views of a parent are built only when that
' parent is first selected, and are reconciled against the model on later selections. The new and
' delete commands change the shared model collections first, then refresh the header and re-verify
' only the currently selected parent, so other parents catch up when they are next selected. Each
' command handler reports exceptions in a message box instead of letting them propagate.
Imports GALNOTIA
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.Tools
Imports M4View.Common
Imports M4View.Messaging

Public Class AppModelGroupsView
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "INotifyPropertyChanged"
    ''' <summary>
    ''' Event on property changed.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Private method raising the property changed event.
    ''' The method fails, when the property propertyName cannot be resolved.
    ''' </summary>
    ''' <param name="propertyName">The name of the property to raise the event for.</param>
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

    ''' <summary>
    ''' Keeps references to the model's own collections rather than copies, so later adds and
    ''' removals act directly on the passed AppModelGroups; a null argument is rejected before any
    ''' state is touched.
    ''' </summary>
    Public Sub New(ByVal groups As AppModelGroups)
        If groups Is Nothing Then Throw New ArgumentNullException(NameOf(groups))
        modelUserGroups = groups.UserGroups
        ' Assigned to the backing field, not through the property, so a null user list from the
        ' model stays null here until the GroupUsers getter first replaces it.
        _GroupUsers = groups.GroupUsers
        For Each group In groups.UserGroups
            AddParentGroupView(group)
        Next group
        SetHeader()
    End Sub

    ''' <summary>
    ''' Model group list shared by key lookup, child-view building and verification; every group
    ''' view is derived from it.
    ''' </summary>
    Private WithEvents modelUserGroups As UserGroups

    Public ReadOnly Property Header As String

    ''' <summary>
    ''' The names of user groups
    ''' </summary>
    Public ReadOnly Property ParentGroups As New ObjectModel.ObservableCollection(Of ParentGroupView)

    Private _SelectedParentGroup As ParentGroupView
    ''' <summary>
    ''' Selecting a parent prepares its sub-views before the change is announced, so bindings never
    ''' see a selected parent without child and user collections; clearing the selection only resets
    ''' the flag.
    ''' </summary>
    Public Property SelectedParentGroup As ParentGroupView
        Get
            Return _SelectedParentGroup
        End Get
        Set(value As ParentGroupView)
            If Not _SelectedParentGroup Is value Then
                If value Is Nothing Then
                    _IsParentGroupSelected = False
                Else
                    ' A null collection means the parent was never selected; it is built once here
                    ' and afterwards only reconciled, which keeps existing ChildGroupView
                    ' instances and any state they hold.
                    If value.ChildGroups Is Nothing Then
                        value.ChildGroups = GetChildGroupViews(value.ParentGroup)
                    Else
                        VerifyChildGroupViews(value)
                    End If
                    If value.AssignedUserViews Is Nothing Then
                        value.AssignedUserViews = GetGroupUserViews(value.ParentGroup)
                    Else
                        VerifyGroupUserViews(value)
                    End If
                    _IsParentGroupSelected = True
                End If
                _SelectedParentGroup = value
                RaisePropertyChanged("SelectedParentGroup")
                RaisePropertyChanged("IsParentGroupSelected")
            End If
        End Set
    End Property

    Private _IsParentGroupSelected As Boolean
    Public ReadOnly Property IsParentGroupSelected As Boolean
        Get
            Return _IsParentGroupSelected
        End Get
    End Property

    ''' <summary>
    ''' Created lazily, so every user command and lookup can rely on a non-null collection even when
    ''' the model supplied none.
    ''' </summary>
    Public ReadOnly Property GroupUsers As GroupUsers
        Get
            If _GroupUsers Is Nothing Then _GroupUsers = New GroupUsers
            Return _GroupUsers
        End Get
    End Property
    Private _GroupUsers As GroupUsers

    Public Property SelectedGroupUser As GroupUser
        Get
            Return _SelectedGroupUser
        End Get
        Set(value As GroupUser)
            ' Same-instance assignments are ignored, so no change events fire; the flag is derived
            ' from the new value before either event is raised.
            If Not _SelectedGroupUser Is value Then
                _SelectedGroupUser = value
                _IsGroupUserSelected = Not value Is Nothing
                RaisePropertyChanged("SelectedGroupUser")
                RaisePropertyChanged("IsGroupUserSelected")
            End If
        End Set
    End Property
    Private _SelectedGroupUser As GroupUser

    Public ReadOnly Property IsGroupUserSelected As Boolean
        Get
            Return _IsGroupUserSelected
        End Get
    End Property
    Private _IsGroupUserSelected As Boolean

    Public ReadOnly Property NewGroupCommand As New CommandView(AddressOf OnNewGroupCommand)
    Private Sub OnNewGroupCommand(parameter As Object)
        Try
            NewGroup()
        Catch ex As Exception
            MessageView.Show("Exception in AppModelGroupsView.OnNewGroupCommand:" & Environment.NewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Picks the lowest free numbered key; with Group1 and Group3 present, i stops at 2, giving
    ''' RoleKey "Group2" and Title "Group 2".
    ''' </summary>
    Private Sub NewGroup()
        Dim group As New UserGroup
        Dim i = 1
        Const roleKey = "Group"
        ' Compares role keys only, so an existing title "Group 1" with a different key does not
        ' block i = 1.
        Do While GroupKeyExists(roleKey & i.ToString(M4App.InvariantCulture))
            i += 1
        Loop
        group.Title = "Group " & i.ToString(M4App.InvariantCulture)
        group.RoleKey = roleKey & i.ToString(M4App.InvariantCulture)
        modelUserGroups.Add(group)
        AddParentGroupView(group)
        ' Adds the new group as a possible child of the selected parent right away; other parents
        ' receive it through verification when selected.
        If Not SelectedParentGroup Is Nothing Then VerifyChildGroupViews(SelectedParentGroup)
        SetHeader()
    End Sub

    ''' <summary>
    ''' Linear scan with case-sensitive string equality, so "group1" does not collide with "Group1".
    ''' </summary>
    Private Function GroupKeyExists(key As String) As Boolean
        For Each grp In modelUserGroups
            If grp.RoleKey = key Then Return True
        Next grp
        Return False
    End Function

    Public ReadOnly Property DeleteGroupCommand As New CommandView(AddressOf OnDeleteGroupCommand)
    Private Sub OnDeleteGroupCommand(parameter As Object)
        Try
            DeleteGroup()
        Catch ex As Exception
            MessageView.Show("Exception in AppModelGroupsView.OnDeleteGroupCommand:" & Environment.NewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Needs a selected parent; without one it only logs a warning and changes nothing.
    ''' </summary>
    Private Sub DeleteGroup()
        If SelectedParentGroup Is Nothing Then
            LogManager.LogWarning("OnDeleteCommand: SelectedParentGroup Is Null")
            Return
        End If
        ' Any result other than No counts as confirmation, so a dialog closed without an explicit
        ' answer still deletes.
        If MessageView.Show("Delete Group """ & SelectedParentGroup.ParentGroup.RoleKey & """?",
        MessageButtons.YesNo) <> MessageResult.No Then
            ' Removed from the model first, so later verification of other parents drops their
            ' child view for this group.
            modelUserGroups.Remove(SelectedParentGroup.ParentGroup)
            ParentGroups.Remove(SelectedParentGroup)
            SetHeader()
        End If
    End Sub

    ''' <summary>
    ''' With three parents the header reads "3 user groups defined"; an empty collection gives "[no
    ''' groups defined]".
    ''' </summary>
    Private Sub SetHeader()
        If ParentGroups Is Nothing OrElse ParentGroups.Count = 0 Then
            _Header = "[no groups defined]"
        Else
            _Header = ParentGroups.Count.ToString(M4App.InvariantCulture) & " user groups defined"
        End If
        RaisePropertyChanged("Header")
    End Sub

    Private Sub AddParentGroupView(group As UserGroup)
        Dim parentGroupView As New ParentGroupView(group)
        ParentGroups.Add(parentGroupView)
    End Sub

    ''' <summary>
    ''' Gets the collection of all groups in the user groups except parentGroup
    ''' </summary>
    Private Function GetChildGroupViews(parentGroup As UserGroup) As ObjectModel.ObservableCollection(Of ChildGroupView)
        ' Lists every model group except the parent itself, in model order; with one group in
        ' total the result is empty.
        Dim result As New ObjectModel.ObservableCollection(Of ChildGroupView)
        Dim cgv As ChildGroupView
        For Each ug In modelUserGroups
            ' Compared by reference, so a different group object that shares the parent's key is
            ' still offered as a child.
            If ug Is parentGroup Then Continue For
            cgv = New ChildGroupView(ug, parentGroup)
            result.Add(cgv)
        Next ug
        Return result
    End Function

    ''' <summary>
    ''' Verifies if the child group view contains all child groups and if all child group view is still 
    ''' contained in the AppModelGroups.
    ''' </summary>
    Private Sub VerifyChildGroupViews(parentGroupView As ParentGroupView)
        ' First pass: views whose group has left the model are collected and removed afterwards,
        ' since the collection cannot change while it is being enumerated.
        Dim obsoleteChildGroups As New ObjectModel.ObservableCollection(Of ChildGroupView)
        Dim cgv As ChildGroupView
        For Each cgv In parentGroupView.ChildGroups
            If modelUserGroups.Contains(cgv.ChildGroup) Then Continue For
            obsoleteChildGroups.Add(cgv)
        Next cgv
        For Each cgv In obsoleteChildGroups
            parentGroupView.ChildGroups.Remove(cgv)
        Next cgv
        ' Second pass, e.g. model A, B, C with parent A and existing views for B and D: D is
        ' dropped, the candidates B, C lose B, and only a view for C is appended at the end.
        Dim allChildGroups As New List(Of UserGroup)
        allChildGroups.AddRange(modelUserGroups)
        allChildGroups.Remove(parentGroupView.ParentGroup)
        For Each cgv In parentGroupView.ChildGroups
            allChildGroups.Remove(cgv.ChildGroup)
        Next cgv
        '   ^^ All child groups, that are contained in the user groups, are removed
        For Each childGroup In allChildGroups
            '   All remaining child groups are new; new child group views are created and added to the collection
            cgv = New ChildGroupView(childGroup, parentGroupView.ParentGroup)
            parentGroupView.ChildGroups.Add(cgv)
        Next childGroup
    End Sub

    Public ReadOnly Property NewUserCommand As New CommandView(AddressOf OnNewUserCommand)
    Private Sub OnNewUserCommand(parameter As Object)
        Try
            NewUser()
        Catch ex As Exception
            MessageView.Show("Exception in AppModelGroupsView.OnNewUserCommand:" & Environment.NewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same lowest-free-number scheme as groups, keyed on the login name; with User1 present the
    ''' new user gets "User2" and title "User 2".
    ''' </summary>
    Private Sub NewUser()
        Dim user As New GroupUser
        Dim i = 1
        Const userKey = "User"
        Do While UserKeyExists(userKey & i.ToString(M4App.InvariantCulture))
            i += 1
        Loop
        user.Title = "User " & i.ToString(M4App.InvariantCulture)
        user.LoginName = userKey & i.ToString(M4App.InvariantCulture)
        GroupUsers.Add(user)
        ' Adds an assigned-user view for the new user to the selected parent only; other parents
        ' pick it up through verification when selected.
        If Not SelectedParentGroup Is Nothing Then VerifyGroupUserViews(SelectedParentGroup)
    End Sub

    Private Function UserKeyExists(key As String) As Boolean
        For Each u In GroupUsers
            If u.LoginName = key Then Return True
        Next u
        Return False
    End Function

    Public ReadOnly Property DeleteUserCommand As New CommandView(AddressOf OnDeleteUserCommand)
    Private Sub OnDeleteUserCommand(parameter As Object)
        Try
            DeleteUser()
        Catch ex As Exception
            MessageView.Show("Exception in AppModelGroupsView.OnDeleteUserCommand:" & Environment.NewLine & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing beyond a logged warning when no user is selected, and like group deletion
    ''' treats any answer other than No as confirmation.
    ''' </summary>
    Private Sub DeleteUser()
        If SelectedGroupUser Is Nothing Then
            LogManager.LogWarning("OnDeleteUserCommand: SelectedGroupUser Is Null")
            Return
        End If
        If MessageView.Show("Delete User """ & SelectedGroupUser.LoginName & """?",
                            MessageButtons.YesNo) <> MessageResult.No Then
            GroupUsers.Remove(SelectedGroupUser)
            ' Drops the deleted user's view from the selected parent; the selection itself is left
            ' unchanged here.
            If Not SelectedParentGroup Is Nothing Then VerifyGroupUserViews(SelectedParentGroup)
        End If
    End Sub


    ''' <summary>
    ''' Gets the collection of all available group user views
    ''' </summary>
    Private Function GetGroupUserViews(parentGroup As UserGroup) As ObjectModel.ObservableCollection(Of GroupUserView)
        ' One view is made per user in the shared list, each bound to this parent, regardless of
        ' whether the user is assigned to it.
        Dim result As New ObjectModel.ObservableCollection(Of GroupUserView)
        Dim guv As GroupUserView
        For Each user In GroupUsers
            guv = New GroupUserView(user, parentGroup)
            result.Add(guv)
        Next user
        Return result
    End Function

    ''' <summary>
    ''' Verifies if the AssignedUserViews contains all group users and if all group user views are still 
    ''' contained in the GroupUsers.
    ''' </summary>
    Private Sub VerifyGroupUserViews(parentGroupView As ParentGroupView)
        ' Reconciles in the same two passes as child groups: views for users no longer in
        ' GroupUsers are removed first, then views are appended for users still lacking one.
        Dim obsoleteGroupUsers As New ObjectModel.ObservableCollection(Of GroupUserView)
        Dim guv As GroupUserView
        For Each guv In parentGroupView.AssignedUserViews
            If GroupUsers.Contains(guv.GroupUser) Then Continue For
            obsoleteGroupUsers.Add(guv)
        Next guv
        For Each guv In obsoleteGroupUsers
            parentGroupView.AssignedUserViews.Remove(guv)
        Next guv
        ' Copies the user list so that removing already-viewed users leaves the shared collection
        ' untouched.
        Dim allGroupUsres As New List(Of GroupUser)(GroupUsers)
        For Each guv In parentGroupView.AssignedUserViews
            allGroupUsres.Remove(guv.GroupUser)
        Next guv
        For Each user In allGroupUsres
            guv = New GroupUserView(user, parentGroupView.ParentGroup)
            parentGroupView.AssignedUserViews.Add(guv)
        Next user
    End Sub

End Class
