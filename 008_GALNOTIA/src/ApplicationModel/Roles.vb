' Observable, serializable collection of Role objects that creates roles with space-free keys,
' finds roles by key and keeps a cached list of keys. The RoleKeys cache is dropped whenever the
' collection changes or an added role reports a Key change, and it is rebuilt on the next read.
' AddNewRole without a key passes that list to GetIndexedName to derive a name from "Role".
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Runtime.Serialization
Imports GALNOTIA.Tools

Namespace ApplicationModel
<CollectionDataContract>
Public Class Roles
    Inherits ObservableCollection(Of Role)

    Public Sub New()

    End Sub

    Public Function AddNewRole(appModel As AppModel) As Role
        Dim key = Tools.StringFunctions.GetIndexedName("Role", RoleKeys)
        Return AddNewRole(appModel, key)
    End Function

    Public Function AddNewRole(appModel As AppModel, key As String) As Role
        Dim newRole = New Role(appModel)


        If key Is Nothing Then Throw New ArgumentNullException("key")
        ' Spaces are stripped, so "Admin User" is stored as "AdminUser"; a null key throws after
        ' the Role object is constructed but before anything is added.
        newRole.Key = key.Replace(" ", "")
        Add(newRole)

        Return newRole
    End Function

    ''' <summary>
    ''' Any add, remove or reset clears the key cache, and so does renaming the Key of an added role.
    ''' </summary>
    Private Sub OnRolesCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles MyBase.CollectionChanged
        _RoleKeys = Nothing
        ' Removals and resets carry no NewItems, so only added or replacing roles get a Key-change
        ' subscription.
        If e.NewItems Is Nothing Then Return
        For Each item As Role In e.NewItems
            AddHandler item.PropertyChanged, AddressOf OnRolePropertyChanged
        Next
    End Sub

    Private Sub OnRolePropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "Key" Then _RoleKeys = Nothing
    End Sub

    Private _RoleKeys As List(Of String)
    <IgnoreDataMember>
    Public ReadOnly Property RoleKeys As List(Of String)
        Get
            If _RoleKeys Is Nothing Then
                _RoleKeys = New List(Of String)
                For Each item As Role In Me
                    _RoleKeys.Add(item.Key)
                Next
            End If

            ' The cached list itself is returned, so it reflects the roles as they stood at its
            ' last rebuild.
            Return _RoleKeys
        End Get
    End Property
    ''' <summary>
    ''' Returns the first role whose Key equals key, or Nothing when there is none.
    ''' </summary>
    Public Function GetRole(key As String) As Role
        For Each item As Role In Me
            If item.Key = key Then
                Return item
            End If
        Next
        Return Nothing
    End Function
End Class
End Namespace
