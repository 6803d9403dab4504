Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.Exceptions

Namespace GroupReader

    <DataContract>
    Public Class AppModelGroupReader : Inherits DataObject : Implements IGroupReader

        Private userFullName As String
        Private assignedAddedGroups As List(Of UserGroup)

        ''' <summary>
        ''' DataContract deserialization does not run constructors, so after deserializing,
        ''' AppModelGroups holds only what the data provided.
        ''' </summary>
        Public Sub New()

            _AppModelGroups = New AppModelGroups

        End Sub

        Public Function GetRoles(userFullName As String) As List(Of String) Implements IGroupReader.GetRoles

            Dim assignedGroups As New List(Of String) 'these groups will be returned as roles
            ' Each group is processed at most once unassigned and once assigned, so a group first
            ' reached under an unassigned parent still inherits from an assigned parent reached
            ' later. This also prevents endless recursion on cyclic child lists.
            Dim addedGroups As New ObservableCollection(Of UserGroup) 'for checking, that mutual childgroups won´t be added more than once

            ' The comparison with "" also rejects Nothing.
            If userFullName = "" Then Throw New ArgumentNullException("userFullName")
            Me.userFullName = userFullName
            assignedAddedGroups = New List(Of UserGroup)


            'Recursive enumeration of all UserGroups and their childgroups. We need to take the parent groups into account.
            AddGroups(AppModelGroups.UserGroups, addedGroups, assignedGroups, False)


            Return assignedGroups

        End Function

        ''' <summary>
        ''' Enumerates through all user groups defined in AppModelGroups. If the key field of a UserGroup is not empty and the user is assigned to this group, then the key will be added to the assignedGroups list (roles).
        ''' </summary>
        ''' <param name="userGroups">Current enumeration of user groups. Should contain AppModelGroups.UserGroups at first call.</param>
        ''' <param name="addedGroups">All groups, that have already been processed.</param>
        ''' <param name="assignedGroups">The current user´s roles keys.</param>
        ''' <param name="parentAssigned">Indicates, that the parent group was assigned.</param>
        Private Sub AddGroups(userGroups As ObservableCollection(Of UserGroup), addedGroups As ObservableCollection(Of UserGroup), assignedGroups As List(Of String), parentAssigned As Boolean)

            Dim assigned As Boolean

            For Each userGroup As UserGroup In userGroups

                assigned = False

                If (parentAssigned AndAlso Not assignedAddedGroups.Contains(userGroup)) OrElse Not addedGroups.Contains(userGroup) Then

                    ' note the parentAssigned property. If the parent group was assigned, then all childgroups are also assigned.

                    If parentAssigned Then
                        assigned = True
                    Else
                        ' A user counts as assigned only through an exact key match on
                        ' userFullName in AssignedUsers.
                        assigned = userGroup.AssignedUsers.ContainsKey(userFullName)
                    End If

                    ' A group without a RoleKey adds no role itself, but its assignment is still
                    ' passed on to its child groups.
                    If assigned AndAlso userGroup.RoleKey <> "" AndAlso Not assignedGroups.Contains(userGroup.RoleKey) Then assignedGroups.Add(userGroup.RoleKey)
                    If Not addedGroups.Contains(userGroup) Then addedGroups.Add(userGroup)
                    If assigned Then assignedAddedGroups.Add(userGroup)

                    AddGroups(userGroup.ChildGroups, addedGroups, assignedGroups, assigned)

                End If
            Next

        End Sub

        Private WithEvents _AppModelGroups As AppModelGroups
        <DataMember,
        Browsable(True),
        Category("AppModelGroupReader"),
        Description("Groups definitions stored in the ApplicationModel.")>
        Public Property AppModelGroups As AppModelGroups
            Get
                Return _AppModelGroups
            End Get
            Set(value As AppModelGroups)
                _AppModelGroups = value
                RaisePropertyChanged("AppModelGroups")
            End Set
        End Property

        Private Sub OnAppModelGroupsPropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _AppModelGroups.PropertyChanged

            ' Forwards nested changes with the property path prefixed, for example
            ' "AppModelGroups.UserGroups".
            RaisePropertyChanged(sender, "AppModelGroups." & e.PropertyName)
        End Sub


    End Class

End Namespace
