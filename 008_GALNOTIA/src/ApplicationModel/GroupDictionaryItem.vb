' Holds one dictionary entry that pairs a directory group name with a role key, plus an optional
' custom title, for display and editing in a property grid. Every setter raises its own change
' notice and then calls OnPropertyChanged, which forwards to the owning GroupDictionaryItems and
' re-raises Header, so the container and any bound list refresh. The back-reference to the
' container is not serialized; the container restores it after deserialization and when items are
' added.
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace ApplicationModel

<DataContract>
Public Class GroupDictionaryItem : Inherits DataObject : Implements ITitledListItem
#Region " Container "
    Private _GroupDictionaryItems As GroupDictionaryItems

    <IgnoreDataMember>
    <Browsable(False)>
    Public Property GroupDictionaryItems As GroupDictionaryItems
        Get
            Return _GroupDictionaryItems
        End Get
        Set(value As GroupDictionaryItems)
            _GroupDictionaryItems = value
        End Set
    End Property

    ''' <summary>
    ''' Display text chosen by priority: Title, else both names joined, else whichever one is set,
    ''' else the type name. VB treats Nothing as equal to "", so unset strings fall through; e.g.
    ''' Title empty, ActiveDirectoryGroup "Sales" and RoleKey "Admin" give "Sales - Admin".
    ''' </summary>
    <IgnoreDataMember>
    <Browsable(False)>
    Public ReadOnly Property Header As String Implements ITitledListItem.Header
        Get
            If Title <> "" Then
                Return Title
            Else
                If ActiveDirectoryGroup <> "" AndAlso RoleKey <> "" Then
                    Return ActiveDirectoryGroup & " - " & RoleKey
                ElseIf ActiveDirectoryGroup <> "" Then
                    Return ActiveDirectoryGroup
                ElseIf RoleKey <> "" Then
                    Return RoleKey
                Else
                    Return Me.GetType().Name
                End If
            End If
        End Get
    End Property
#End Region

#Region " Title "
    Private _Title As String

    <DataMember(EmitDefaultValue:=False)>
    <Browsable(True)>
    <Category("GroupDictionaryItem")>
    <Description("Custom title of item.")>
    Public Property Title As String Implements ITitledListItem.Title
        Get
            Return _Title
        End Get
        Set(value As String)
            _Title = value
            RaisePropertyChanged("Title")
            OnPropertyChanged()
        End Set
    End Property
#End Region

    <DataMember(EmitDefaultValue:=False)>
    <Browsable(True)>
    <Category("GroupDictionaryItem")>
    <Description("Name of ActiveDirectoryGroup.")>
    Public Property ActiveDirectoryGroup As String
        Get
            Return _ActiveDirectoryGroup
        End Get
        Set(value As String)
            _ActiveDirectoryGroup = value
            RaisePropertyChanged("ActiveDirectoryGroup")
            OnPropertyChanged()
        End Set
    End Property : Private _ActiveDirectoryGroup As String

    <DataMember(EmitDefaultValue:=False)>
    <Browsable(True)>
    <Category("GroupDictionaryItem")>
    <Description("Name of RoleKey.")>
    Public Property RoleKey As String
        Get
            ' RoleKey is stored in _M4Group, but serialization uses the RoleKey member name.
            Return _M4Group
        End Get
        Set(value As String)
            _M4Group = value
            RaisePropertyChanged("RoleKey")
            OnPropertyChanged()
        End Set
    End Property : Private _M4Group As String

    ''' <summary>
    ''' Skips the container call while the item is detached, e.g. before it is added to a list or
    ''' while the serializer runs the setters during deserialization.
    ''' </summary>
    Private Sub OnPropertyChanged()
        If Me.GroupDictionaryItems IsNot Nothing Then
            Me.GroupDictionaryItems.OnItemPropertyChanged()
        End If
        RaisePropertyChanged("Header")
    End Sub

End Class

End Namespace
