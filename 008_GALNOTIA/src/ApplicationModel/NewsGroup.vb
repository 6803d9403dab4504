' Defines one news group whose read and write permissions are edited as expandable objects in a
' property grid. Each permission has a public property that lazily creates a Permission bound to
' this group and a process type. A private serialized twin of each returns Nothing for an unset or
' None permission, so EmitDefaultValue drops it from the output. The two properties of each pair
' share one backing field.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes

Namespace ApplicationModel

<DataContract>
Public Class NewsGroup : Inherits AppModelItem

    ''' <summary>
    ''' During deserialization this writes the shared field and raises the public ReadPermission
    ''' name.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    <Browsable(False)>
    Private Property ReadPermissionData As Permission
        Get
            If _ReadPermission Is Nothing OrElse _ReadPermission.PermissionType = PermissionType.None Then
                Return Nothing
            Else
                Return _ReadPermission
            End If
        End Get
        Set(value As Permission)
            _ReadPermission = value
            RaisePropertyChanged("ReadPermission")
        End Set
    End Property

    <IgnoreDataMember>
    <Browsable(True)>
    <Category("NewsGroup")>
    <Description("Permission setting for reading news.")>
    <ExpandableObject>
    Public Property ReadPermission As Permission
        Get
            ' Created on first read, so callers such as NewsGroups can query HasPermission without
            ' a null check unless Nothing was assigned.
            If _ReadPermission Is Nothing Then _ReadPermission = New Permission(Me, ProcessType.Read)
            Return _ReadPermission
        End Get
        Set(value As Permission)
            _ReadPermission = value
            RaisePropertyChanged("ReadPermission")
        End Set
    End Property : Private _ReadPermission As Permission

    <DataMember(EmitDefaultValue:=False)>
    <Browsable(False)>
    Private Property WritePermissionData As Permission
        Get
            If _WritePermission Is Nothing OrElse _WritePermission.PermissionType = PermissionType.None Then
                Return Nothing
            Else
                Return _WritePermission
            End If
        End Get
        Set(value As Permission)
            _WritePermission = value
            RaisePropertyChanged("WritePermission")
        End Set
    End Property

    <IgnoreDataMember>
    <Browsable(True)>
    <Category("NewsGroup")>
    <Description("Permission setting for writing news.")>
    <ExpandableObject>
    Public Property WritePermission As Permission
        Get
            If _WritePermission Is Nothing Then _WritePermission = New Permission(Me, ProcessType.Write)
            Return _WritePermission
        End Get
        Set(value As Permission)
            _WritePermission = value
            RaisePropertyChanged("WritePermission")
        End Set
    End Property : Private _WritePermission As Permission

    ''' <summary>
    ''' Returns the inherited Guid under the name Value.
    ''' </summary>
    <IgnoreDataMember>
    <Browsable(False)>
    Public Overloads ReadOnly Property Value As Guid
        Get
            Return Guid
        End Get
    End Property

    ''' <summary>
    ''' The parent collection is handed to the base constructor.
    ''' </summary>
    Public Sub New(ByVal newsGroups As NewsGroups)
        MyBase.New(newsGroups)
    End Sub

End Class

End Namespace
