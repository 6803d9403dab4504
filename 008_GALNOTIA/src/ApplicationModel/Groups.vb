' Holds the application model's own user groups and locally defined users in two observable
' collections, and gives each top-level item a back-reference to the owning AppModelGroups. The
' reference is set when a collection is assigned and kept current by CollectionChanged handlers,
' which clear it on removed items and set it on added ones. Items call back through that reference
' when they change, so any edit surfaces as a single "UserGroups" or "GroupUsers" notification on
' the owner. UserGroup also nests child groups and assigned users, and can flatten all its
' descendants.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace ApplicationModel
''' <summary>Contains a collection of approles 
''' for model GroupsForRuleSets based users in addition to the ones from Domain and Azure.
''' This will add both user groups defined directly in this model as 
''' they are found in the Domain UserGroups.</summary>
<DataContract()> Public Class AppModelGroups : Inherits DataObject

    ''' <summary>
    ''' Both collections are created lazily on first read, so nothing needs setting here.
    ''' </summary>
    Public Sub New()
        ' Required for XML Serialization
    End Sub

#Region " UserGroups "

    Private WithEvents _UserGroups As UserGroups

    ''' <summary>Gets or sets a collection of User Groups.</summary>
    ''' <value>A collection of User Groups.</value>
    <DataMember()> <Browsable(False)> Public Property UserGroups() As UserGroups
        Get
            ' Lazy creation means the getter never returns Nothing.
            If _UserGroups Is Nothing Then
                _UserGroups = New UserGroups()
            End If
            Return _UserGroups
        End Get
        Set(ByVal value As UserGroups)
            ' Nothing is rejected so the collection is always present after assignment.
            If value Is Nothing Then
                Throw New ArgumentNullException("value")
            End If
            _UserGroups = value
            ' Claims every group in the new collection; assigning the WithEvents field also moves
            ' the CollectionChanged handler to that collection.
            For Each UserGroup As UserGroup In _UserGroups
                UserGroup.AppModelGroups = Me
            Next
            RaisePropertyChanged("UserGroups")
        End Set
    End Property

    Private Sub OnUserGroupsCollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _UserGroups.CollectionChanged
        ' Old items are handled before new ones, so an item that is both removed and re-added in a
        ' Replace ends with its back-reference set.
        If e.OldItems IsNot Nothing Then
            For Each Item As Object In e.OldItems
                CType(Item, UserGroup).AppModelGroups = Nothing
            Next
        End If
        If e.NewItems IsNot Nothing Then
            For Each Item As Object In e.NewItems
                CType(Item, UserGroup).AppModelGroups = Me
            Next
        End If
        RaisePropertyChanged("UserGroups")
    End Sub

    ''' <summary>
    ''' Called by UserGroup.NotifyChange, so an edit to any owned group's properties or lists raises
    ''' the collection-level notification.
    ''' </summary>
    Friend Sub OnUserGroupChanged()
        RaisePropertyChanged("UserGroups")
    End Sub

#End Region

#Region " GroupUsers "

    Private WithEvents _GroupUsers As GroupUsers

    ''' <summary>Gets or sets a collection of GroupUsers, users that are defined in the appmodel.</summary>
    ''' <value>A collection of GroupUser.</value>
    <DataMember()> <Browsable(False)> Public Property GroupUsers() As GroupUsers
        Get
            If _GroupUsers Is Nothing Then
                _GroupUsers = New GroupUsers()
            End If
            Return _GroupUsers
        End Get
        Set(ByVal value As GroupUsers)
            If value Is Nothing Then
                Throw New ArgumentNullException("value")
            End If
            _GroupUsers = value
            ' Claims every user in the new collection, as the UserGroups setter does for groups.
            For Each GroupUser As GroupUser In _GroupUsers
                GroupUser.AppModelGroups = Me
            Next
            RaisePropertyChanged("GroupUsers")
        End Set
    End Property

    Private Sub OnGroupUsersCollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _GroupUsers.CollectionChanged
        If e.OldItems IsNot Nothing Then
            For Each Item As Object In e.OldItems
                CType(Item, GroupUser).AppModelGroups = Nothing
            Next
        End If
        If e.NewItems IsNot Nothing Then
            For Each Item As Object In e.NewItems
                CType(Item, GroupUser).AppModelGroups = Me
            Next
        End If
        RaisePropertyChanged("GroupUsers")
    End Sub

    ''' <summary>
    ''' Called by GroupUser.NotifyChange when Title or LoginName changes.
    ''' </summary>
    Friend Sub OnGroupUsersChanged()
        RaisePropertyChanged("GroupUsers")
    End Sub

#End Region

End Class

<DataContract()> Public Class GroupUser : Inherits DataObject

    ''' <summary>
    ''' Public field set only by the AppModelGroups handlers; while Nothing, edits to this user
    ''' raise no notification.
    ''' </summary>
    Public AppModelGroups As AppModelGroups

    Private _Title As String
    ''' <summary>
    ''' Order values fix the element order in serialized output: Title first, then LoginName.
    ''' </summary>
    <DataMember(Order:=1)> <Browsable(True), Category("GroupUser"), Description("Title of group user.")> Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(ByVal value As String)
            _Title = value
            NotifyChange()
        End Set
    End Property

    Private _LoginName As String
    <DataMember(Order:=2)> <Browsable(True), Category("GroupUser"), Description("LoginName of group user.")> Public Property LoginName() As String
        Get
            Return _LoginName
        End Get
        Set(ByVal value As String)
            _LoginName = value
            NotifyChange()
        End Set
    End Property

    ''' <summary>
    ''' A user with no owner changes silently.
    ''' </summary>
    Private Sub NotifyChange()
        If AppModelGroups IsNot Nothing Then
            AppModelGroups.OnGroupUsersChanged()
        End If
    End Sub

End Class

<CollectionDataContract()>
Public Class GroupUsers : Inherits ObservableCollection(Of GroupUser)

    ''' <summary>
    ''' Linear scan comparing LoginName with VB string equality; returns True on the first match and
    ''' False for an empty collection.
    ''' </summary>
    Public Overloads Function ContainsKey(ByVal key As String) As Boolean
        For Each User In Me
            If User.LoginName = key Then
                Return True
            End If
        Next
        Return False
    End Function

End Class

''' <summary>
''' Used both for the owner's top-level groups and for a group's ChildGroups.
''' </summary>
<CollectionDataContract()>
Public Class UserGroups : Inherits ObservableCollection(Of UserGroup)

End Class

''' <summary>Contains information about the UserGroups for this Application Model Groups collection.</summary>
<DataContract()> Public Class UserGroup : Inherits DataObject

    ''' <summary>
    ''' Set by the owner's handlers; only groups that pass through the owner's UserGroups collection
    ''' get it.
    ''' </summary>
    Public AppModelGroups As AppModelGroups

    Private _Title As String
    <DataMember(Order:=1)> <Browsable(True), Category("UserGroup"), Description("Title of user group.")> Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(ByVal value As String)
            _Title = value
            NotifyChange()
        End Set
    End Property

    Private _RoleKey As String
    <DataMember(Order:=2)> <Browsable(True), Category("UserGroup"), Description("RoleKey of user group.")> Public Property RoleKey() As String
        Get
            Return _RoleKey
        End Get
        Set(ByVal value As String)
            _RoleKey = value
            NotifyChange()
        End Set
    End Property

    ''' <summary>
    ''' Member additions and removals are reported through the WithEvents handler below; the setter
    ''' itself raises nothing.
    ''' </summary>
    Private WithEvents _AssignedUsers As GroupUsers
    ' A collection of Users added to this Group.
    <DataMember(Order:=3)> <Browsable(True), Category("UserGroup"), Description("Members assigned to this group. Use Domain\UserName format.")> Public Property AssignedUsers() As GroupUsers
        Get
            If _AssignedUsers Is Nothing Then
                _AssignedUsers = New GroupUsers()
            End If
            Return _AssignedUsers
        End Get
        Set(ByVal value As GroupUsers)
            ' No null check; if Nothing is assigned, the next read of the getter creates a new
            ' empty collection.
            _AssignedUsers = value
        End Set
    End Property

    ''' <summary>
    ''' Adding or removing members notifies both the owner and this group's own listeners; property
    ''' edits on a member are not seen here.
    ''' </summary>
    Private Sub OnAssignedUserCollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _AssignedUsers.CollectionChanged
        NotifyChange()
        RaisePropertyChanged("AssignedUsers")
    End Sub

    Private WithEvents _ChildGroups As UserGroups
    <DataMember(Order:=4)> <Browsable(True), Category("UserGroup"), Description("Child user groups of this group.")> Public Property ChildGroups() As UserGroups
        Get
            If _ChildGroups Is Nothing Then
                _ChildGroups = New UserGroups()
            End If
            Return _ChildGroups
        End Get
        Set(ByVal value As UserGroups)
            _ChildGroups = value
        End Set
    End Property

    <IgnoreDataMember()>
    <Browsable(False)> Public ReadOnly Property AllChildGroups() As List(Of UserGroup)
        Get
            ' Builds the list depth-first, parents before their children; the group itself is
            ' included only if a cycle leads back to it.
            Dim childItems As New List(Of UserGroup)
            AddChildGroups(childItems)
            Return childItems
        End Get
    End Property

    ''' <summary>
    ''' The Contains check makes a group reachable by two paths appear once and stops cycles.
    ''' Example: A has children B and C, and B has child C, so A gives [B, C]; for A→B→A it gives
    ''' [B, A].
    ''' </summary>
    Private Sub AddChildGroups(childItems As List(Of UserGroup))
        For Each UserGroup As UserGroup In ChildGroups
            If Not childItems.Contains(UserGroup) Then
                childItems.Add(UserGroup)
                UserGroup.AddChildGroups(childItems)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Changes to the child list notify the owner and this group's listeners.
    ''' </summary>
    Private Sub _ChildGroups_CollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _ChildGroups.CollectionChanged
        NotifyChange()
        RaisePropertyChanged("ChildGroups")
    End Sub

    Private Sub NotifyChange()
        If AppModelGroups IsNot Nothing Then
            AppModelGroups.OnUserGroupChanged()
        End If
    End Sub

End Class

End Namespace
