' Holds all news groups of an application model together with root read and write permissions, and
' answers which groups may be read or written. Groups are created through AddNewNewsGroup, which
' picks an indexed title, and stored in an observable collection whose changes clear the cached
' title list. The permission queries combine each group's own Permission with the matching
' RootPermission as a fallback and cache their results in lists built on first read. Only the
' group collection and the two root permissions are serialized; the query lists are derived.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports GALNOTIA.Tools
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes

Namespace ApplicationModel

<DataContract>
Public Class NewsGroups : Inherits AppModelItem

#Region " NewsGroups "
    ''' <summary>
    ''' Returns Nothing for an empty collection so EmitDefaultValue leaves it out; on load the
    ''' setter takes the deserialized collection as the backing field, and WithEvents attaches the
    ''' change handler to it.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    <Browsable(False)>
    Private Property GroupsData As ObservableCollection(Of NewsGroup)

        Get
            If _Groups Is Nothing OrElse _Groups.Count = 0 Then
                Return Nothing
            Else
                Return _Groups
            End If
        End Get
        Set(value As ObservableCollection(Of NewsGroup))
            _Groups = value
        End Set

    End Property : Private WithEvents _Groups As ObservableCollection(Of NewsGroup)

    <IgnoreDataMember>
    <Browsable(False)>
    Public ReadOnly Property Groups As ObservableCollection(Of NewsGroup)
        Get
            If _Groups Is Nothing Then _Groups = New ObservableCollection(Of NewsGroup)
            Return _Groups
        End Get
    End Property

    ''' <summary>
    ''' Only the title cache is dropped here; the permission lists are left as they are.
    ''' </summary>
    Private Sub OnGroupsCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _Groups.CollectionChanged
        _NewsGroupTitles = Nothing
        RaisePropertyChanged("Groups")
    End Sub

    ''' <summary>
    ''' The title is derived from the base "NewsGroup" and the current titles, so it depends on
    ''' NewsGroupTitles being in step with Groups.
    ''' </summary>
    Public Function AddNewNewsGroup(ByVal newsGroups As NewsGroups) As NewsGroup
        Dim newtitle As String = StringFunctions.GetIndexedName("NewsGroup", NewsGroupTitles)
        Return AddNewNewsGroup(newsGroups, newtitle)
    End Function

    ''' <summary>
    ''' The new group's parent is the newsGroups argument, while the group itself is added to this
    ''' instance's Groups; Add raises CollectionChanged, which clears the title cache.
    ''' </summary>
    Public Function AddNewNewsGroup(ByVal newsGroups As NewsGroups, ByVal title As String) As NewsGroup
        Dim newNewsGroup As NewsGroup = New NewsGroup(newsGroups)
        newNewsGroup.Title = title
        Groups.Add(newNewsGroup)
        Return newNewsGroup
    End Function

    <IgnoreDataMember>
    <Browsable(False)>
    Public ReadOnly Property NewsGroupTitles As List(Of String)
        Get
            ' Rebuilt only after a collection change; a title edited in place on an existing group
            ' is not picked up until the next change.
            If _NewsGroupTitles Is Nothing Then
                _NewsGroupTitles = New List(Of String)
                For Each mygroup As NewsGroup In Groups
                    _NewsGroupTitles.Add(mygroup.Title)
                Next
            End If
            Return _NewsGroupTitles
        End Get
    End Property : Private _NewsGroupTitles As List(Of String)

#End Region

#Region " Permissions "

    ''' <summary>
    ''' Serialized even at its default, unlike the per-group permissions.
    ''' </summary>
    <DataMember>
    <Browsable(True)>
    <Category("NewsGroups")>
    <Description("Permission setting for reading news.")>
    <ExpandableObject>
    Public Property ReadPermission As RootPermission
        Get
            If _ReadPermission Is Nothing Then _ReadPermission = New RootPermission(Me)
            Return _ReadPermission
        End Get
        Set(value As RootPermission)
            _ReadPermission = value
            RaisePropertyChanged("ReadPermission")
        End Set
    End Property : Private _ReadPermission As RootPermission

    <DataMember>
    <Browsable(True)>
    <Category("NewsGroups")>
    <Description("Permission setting for writing news.")>
    <ExpandableObject>
    Public Property WritePermission As RootPermission
        Get
            If _WritePermission Is Nothing Then _WritePermission = New RootPermission(Me)
            Return _WritePermission
        End Get
        Set(value As RootPermission)
            _WritePermission = value
            RaisePropertyChanged("WritePermission")
        End Set
    End Property : Private _WritePermission As RootPermission

#End Region

#Region " Get NewsGroups by Permission, readonly! "

    <IgnoreDataMember>
    <Browsable(False)>
    Public ReadOnly Property ReadNewsGroupIDs As List(Of Guid)
        Get
            If _ReadNewsGroupIDs Is Nothing Then
                _ReadNewsGroupIDs = New List(Of Guid)
                For Each mygroup As NewsGroup In Groups
                    ' A group's HasPermission of Nothing means undecided and falls back to the
                    ' root permission; True or False decides alone. E.g. group Nothing with root
                    ' True adds the group, while group False with root True leaves it out.
                    Dim bPermission As Boolean? = mygroup.ReadPermission.HasPermission
                    If bPermission IsNot Nothing Then
                        If bPermission Then _ReadNewsGroupIDs.Add(mygroup.Guid)
                    ElseIf ReadPermission.HasPermission() Then
                        _ReadNewsGroupIDs.Add(mygroup.Guid)
                    End If
                Next
            End If
            Return _ReadNewsGroupIDs
        End Get
    End Property : Private _ReadNewsGroupIDs As List(Of Guid)

    <IgnoreDataMember>
    <Browsable(False)>
    Public ReadOnly Property WriteNewsGroups As List(Of NewsGroup)
        Get
            If _WriteNewsGroups Is Nothing Then
                _WriteNewsGroups = New List(Of NewsGroup)
                For Each mygroup As NewsGroup In Groups
                    Dim bPermission As Boolean? = mygroup.WritePermission.HasPermission
                    If bPermission IsNot Nothing Then
                        If bPermission Then _WriteNewsGroups.Add(mygroup)
                    ElseIf WritePermission.HasPermission() Then
                        _WriteNewsGroups.Add(mygroup)
                    End If
                Next
            End If
            Return _WriteNewsGroups
        End Get
    End Property : Private _WriteNewsGroups As List(Of NewsGroup)

    ''' <summary>
    ''' Built from WriteNewsGroups, so it follows the same group-then-root rule.
    ''' </summary>
    <IgnoreDataMember>
    <Browsable(False)>
    Public ReadOnly Property WriteNewsGroupIDs As List(Of Guid)
        Get
            If _WriteNewsGroupIDs Is Nothing Then
                _WriteNewsGroupIDs = New List(Of Guid)
                For Each mygroup As NewsGroup In WriteNewsGroups
                    _WriteNewsGroupIDs.Add(mygroup.Guid)
                Next
            End If
            Return _WriteNewsGroupIDs
        End Get
    End Property : Private _WriteNewsGroupIDs As List(Of Guid)


#End Region

    ''' <summary>
    ''' Returns the Header of the first group whose Guid matches, or an empty string when none
    ''' matches or the collection is empty.
    ''' </summary>
    Public Function GetNewsGroupHeader(ByVal newsGroupID As Guid) As String
        For Each mygroup As NewsGroup In Groups
            If mygroup.Guid = newsGroupID Then
                Return mygroup.Header
            End If
        Next
        Return ""
    End Function

    Public Sub New(ByVal appModel As AppModel)
        MyBase.New(appModel)
    End Sub


End Class

End Namespace
