' Abstract base for permissions, each pointing at a target AppModelItem and holding an optional
' ProcessType plus a role list. Roles are serialized through a private property that yields
' Nothing when the list is empty. The public property instead creates an empty list on demand.
' Role changes are forwarded as PropertyChanged for PermissionRoles and Header.
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace ApplicationModel
    <DataContract()>
    Public MustInherit Class PermissionBase
        Inherits AppModelItem

        ' Constructors
        Public Sub New(ByVal targetItem As AppModelItem)
            MyBase.New(targetItem)
            ' A permission must have a target; Nothing is rejected with an ArgumentNullException.
            If targetItem Is Nothing Then Throw New ArgumentNullException("targetItem", "Target Item for new Permission was null.")
            Me.TargetItem = targetItem
        End Sub

        <DataMember()>
        <Browsable(False)>
        Public Property TargetItem As AppModelItem

        <DataMember()>
        <Browsable(False)>
        Public Property ProcessType As ProcessType?
            Set(ByVal value As ProcessType?)
                _ProcessType = value
                RaisePropertyChanged("ProcessType")
            End Set
            Get
                Return _ProcessType
            End Get
        End Property
        Private _ProcessType As ProcessType?

        '> _PermissionRoles will be 'Nothing' if there are no permission roles!
        <DataMember(EmitDefaultValue:=False)>
        <Browsable(False)>
        Private Property PermissionRolesData As PermissionRoles
            Get
                ' Returns Nothing for a missing or empty list so that, with EmitDefaultValue
                ' False, no empty roles element is written.
                If _PermissionRoles Is Nothing OrElse _PermissionRoles.Roles.Count = 0 Then
                    Return Nothing
                Else
                    Return _PermissionRoles
                End If
            End Get
            Set(ByVal value As PermissionRoles)
                _PermissionRoles = value
            End Set
        End Property
        ''' <summary>
        ''' WithEvents lets the Handles clause below follow whichever instance is assigned,
        ''' including one set through PermissionRolesData.
        ''' </summary>
        Private WithEvents _PermissionRoles As PermissionRoles

        <IgnoreDataMember()>
        <Browsable(True)>
        <Category("Permission")>
        <Description("Assigned roles to this permission.")>
        Public Property PermissionRoles As PermissionRoles
            Set(value As PermissionRoles)
                ' Reference comparison, so assigning the same instance raises no notifications.
                If Not _PermissionRoles Is value Then
                    _PermissionRoles = value
                    RaisePropertyChanged("PermissionRoles")
                    RaisePropertyChanged("Header")
                End If
            End Set
            Get
                If _PermissionRoles Is Nothing Then _PermissionRoles = New PermissionRoles(Me)
                Return _PermissionRoles
            End Get
        End Property
        Private Sub OnPermissionRolesPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles _PermissionRoles.PropertyChanged
            RaisePropertyChanged("PermissionRoles")
            RaisePropertyChanged("Header")
        End Sub

    End Class
End Namespace
