' Builds the tree of view items that the creator shows for an access model. Each view wraps one
' model object (access node, root node, permit, permission, condition or field) and adds its child
' view items to Items in its own constructor, so constructing one node view recursively builds its
' whole subtree. Container views keep a typed list of their child views alongside Items, and their
' add and delete methods pair a change to the model collection with the matching change to that
' list. Delete methods reach their parent through Node and cast it to the container type they
' expect, so each item must sit under that type. Header and ImageKey are derived from the model
' and refreshed when property change notifications name the properties they read.
Imports System.ComponentModel
Imports GALNOTIA.ApplicationModel
Imports M4View
Imports M4View.Common
Imports M4View.Messaging
Imports M4CreatorView.Common
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes

''' <summary>
''' Tree item for one access node. Its children are, in this order, the permits view, the fields
''' view and, only when the node already has child nodes, the child nodes view.
''' </summary>
Public Class AccessNodeView
    Inherits AppModelNodeView

    Private _AccessNode As AccessNode

    Public Sub New(accessNode As AccessNode)
        MyBase.New(accessNode)
        If accessNode Is Nothing Then
            Throw New ArgumentNullException("accessNode")
        End If
        Me.AccessNode = accessNode
        ' SetImageKey is Overridable and is called here, during construction, so an override such
        ' as the one in AccessModelNodeView runs before the derived constructor's body and can
        ' rely only on AccessNode.
        SetImageKey()

        ' Create and add nodes
        PermitsView = New NodePermitsView(accessNode)
        Items.Add(PermitsView)
        FieldsView = New AccessFieldsView(accessNode)
        Items.Add(FieldsView)

        ' A node without child nodes gets no Child Nodes item, so ChildNodesView stays Nothing and
        ' code that reads it must check for that.
        If accessNode.ChildNodes.Count > 0 Then
            ChildNodesView = New AccessNodesView(Me)
            Items.Add(ChildNodesView)
        End If
        _CanMove = True
    End Sub

    <Browsable(False)> _
    Public Property AccessNode() As AccessNode
        Get
            Return _AccessNode
        End Get
        Set(ByVal value As AccessNode)
            _AccessNode = value
        End Set
    End Property

    ''' <summary>
    ''' Maps the node's root permission type to an icon: Yes gives full keys, Roles grey keys and No
    ''' half-grey keys. A RootPermissionType value outside these three throws, and because the
    ''' constructor calls this method, creating the view fails as well.
    ''' </summary>
    Protected Overridable Sub SetImageKey()
        Select Case Me.AccessNode.AccessPermission.PermissionType
            Case RootPermissionType.Yes
                Me.ImageKey = "KeysIcon"
            Case RootPermissionType.Roles
                Me.ImageKey = "KeysGrayIcon"
            Case RootPermissionType.No
                Me.ImageKey = "KeysHalfGrayIcon"
            Case Else
                Throw New Exception("AccessNodeView.SetImageKey. Unexpected RootPermissionType: " + Me.AccessNode.AccessPermission.PermissionType.ToString)
        End Select
    End Sub

    Public Overrides Sub OnMoved(oldIndex As Integer, newIndex As Integer)
        ' The indices go straight to the node list this node sits in, so they must be positions in
        ' that list.
        If AccessNode.IsAccessModelNode Then
            ' Model nodes are reordered in the model's top-level list. The tests run in order, and
            ' the first one that is true chooses the list.
            AccessNode.AccessModelNode.AccessModel.AccessModelNodes.Move(oldIndex, newIndex)
        ElseIf AccessNode.IsAccessRootNodeType Then
            ' Other root nodes are reordered among their parent's child root nodes, which are
            ' reached through ParentNode.AccessRootNode.
            AccessNode.ParentNode.AccessRootNode.ChildRootNodes.Move(oldIndex, newIndex)
        Else
            ' Plain access nodes are reordered in their parent's ChildNodes, the same list
            ' AccessNodesView builds its items from.
            AccessNode.ParentNode.ChildNodes.Move(oldIndex, newIndex)
        End If
    End Sub

    Public Overrides ReadOnly Property Header() As String
        Get
            ' A title that is Nothing, empty or only whitespace falls back to the data node's
            ' table name. For example, Title "  " with table Customer shows Customer.
            If AccessNode.Title Is Nothing OrElse AccessNode.Title.Trim = "" Then
                Return AccessNode.DataNode.TableName
            Else
                Return AccessNode.Title
            End If
        End Get
    End Property

    Protected Overrides Sub OnItemPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        MyBase.OnItemPropertyChanged(sender, e)
        If e Is Nothing Then
            Throw New ArgumentNullException("e")
        End If

        ' Property names arrive as paths. A change to the data node's TableName matters because
        ' Header falls back to it when Title is blank.
        Select Case e.PropertyName
            Case "Title", "DataNode.TableName"
                ' Title has been changed from AppModelView
                RaisePropertyChanged("Header")
                Return
            ' Only the icon depends on the permission type, so no Header notification is raised
            ' here.
            Case "RootPermission.PermissionType"
                SetImageKey()

        End Select
    End Sub

    ''' <summary>
    ''' Hidden from the property grid. These three hold the child items created in the constructor
    ''' so that other views can reach them, as AccessRootNodesView.AddRootNode does through
    ''' FieldsView.
    ''' </summary>
    <Browsable(False)> _
    Public Property PermitsView() As NodePermitsView
    <Browsable(False)> _
    Public Property FieldsView As AccessFieldsView
    <Browsable(False)> _
    Public Property ChildNodesView() As AccessNodesView
    ' End Properties

    Public Overrides Sub Delete()
        ' The parent item must be the AccessNodesView that created this view. Any other parent
        ' makes CType throw InvalidCastException before anything is removed.
        Dim parentNode = CType(Me.Node, AccessNodesView)
        parentNode.AccessNodeViews.Remove(Me)
        ' parentNode.AccessNode is the parent access node, because AccessNodesView shares the
        ' AccessNode of the view that created it. Removing this node from that parent's ChildNodes
        ' detaches it from the model.
        parentNode.AccessNode.ChildNodes.Remove(Me.AccessNode)
        DeleteItem()
    End Sub
End Class

''' <summary>
''' Tree item for an access root node. It shows everything an AccessNodeView shows, plus a Child
''' Root Nodes item that is always added, even when the node has no child root nodes.
''' </summary>
Public Class AccessRootNodeView
    Inherits AccessNodeView

    Private _AccessRootNode As AccessRootNode

    Public Sub New(accessRootNode As AccessRootNode)
        MyBase.New(accessRootNode)
        ' AccessRootNode is set only after the base constructor has finished, so it is Nothing
        ' while AccessNodeView builds its items and calls SetImageKey. The same object is
        ' reachable earlier through AccessNode.
        Me.AccessRootNode = accessRootNode
        ChildRootNodesView = New AccessRootNodesView(accessRootNode)
        Items.Add(ChildRootNodesView)
    End Sub

    <Browsable(False)> _
    Public Property AccessRootNode() As AccessRootNode
        Get
            Return _AccessRootNode
        End Get
        Set(ByVal value As AccessRootNode)
            _AccessRootNode = value
        End Set
    End Property

    <Browsable(False)> _
    Public Property ChildRootNodesView() As AccessRootNodesView

    Public Overrides Sub Delete()
        ' CType throws unless the parent item is an AccessRootNodesView; AccessModelNodeView
        ' overrides this because its parent is the AccessModelView.
        Dim parentNode = CType(Me.Node, AccessRootNodesView)
        parentNode.AccessRootNodeViews.Remove(Me)
        ' Detaching the node from the model is left to AccessRootNode.Remove rather than done on a
        ' parent list here.
        AccessRootNode.Remove()
        DeleteItem()
    End Sub
End Class

''' <summary>
''' Tree item of a model node: an access root node that sits directly under the AccessModelView and
''' also lists its search parameters. A model node has no AccessPermission of its own.
''' </summary>
Public Class AccessModelNodeView
    Inherits AccessRootNodeView

    Public Sub New(modelNode As AccessModelNode)
        MyBase.New(modelNode)
        ' Added after the base constructor, so the search parameters item comes last, after the
        ' permits, fields, any child nodes and the child root nodes.
        SearchParametersView = New SearchParametersView(modelNode)
        Items.Add(SearchParametersView)
    End Sub

    <Browsable(False)>
    Public Property SearchParametersView As SearchParametersView

    ''' <summary>
    ''' The icon is fixed whatever the node's permission. Both AccessNodeView's constructor and its
    ''' permission-type handler call SetImageKey, so this override also keeps the icon fixed after
    ''' later changes.
    ''' </summary>
    Protected Overrides Sub SetImageKey()
        Me.ImageKey = "KeysIcon"
    End Sub

    ''' <summary>
    ''' The node leaves AccessModelNodes; AccessRootNode.Remove detaches its child root nodes.
    ''' </summary>
    Public Overrides Sub Delete()
        ' CType throws unless the parent item is an AccessModelView.
        CType(Me.Node, AccessModelView).AccessModel.AccessModelNodes.Remove(AccessRootNode)
        AccessRootNode.Remove()
        DeleteItem()
    End Sub
End Class

''' <summary>
''' Child Root Nodes container under an AccessRootNodeView. It builds one AccessRootNodeView per
''' existing child root node and adds new ones chosen from the data model.
''' </summary>
Public Class AccessRootNodesView
    Inherits AppModelNodeView

    Private _AddRootNodeCommand As CommandView

    Public Sub New(parentNode As AccessRootNode)
        MyBase.New(parentNode)
        If parentNode Is Nothing Then
            Throw New ArgumentNullException("parentNode")
        End If
        ' Child views are built before ParentNode is assigned. In this class only AddRootNode
        ' reads ParentNode, and it can run only after construction.
        AddChildRootNodes(parentNode)
        _AddRootNodeCommand = New CommandView(AddressOf OnAddRootNodeCommand)
        _AddRootNodeCommand.Header = "Add Child Table"
        _AddRootNodeCommand.ToolTipText = "Adds new child table to this AccessNode."
        ParentNode = parentNode
    End Sub

    Public Overrides ReadOnly Property Header() As String
        Get
            Return "Child Root Nodes"
        End Get
    End Property

    Public Property ParentNode() As AccessRootNode

    ' RootNodes
    Private _AccessRootNodeViews As List(Of AccessRootNodeView)
    ''' <summary>
    ''' Created on first read, so callers never receive Nothing. It tracks the AccessRootNodeView
    ''' children that AddChildRootNode and AddRootNode put into Items.
    ''' </summary>
    Public ReadOnly Property AccessRootNodeViews() As List(Of AccessRootNodeView)
        Get
            If _AccessRootNodeViews Is Nothing Then
                _AccessRootNodeViews = New List(Of AccessRootNodeView)
            End If
            Return _AccessRootNodeViews
        End Get
    End Property

    Private Sub AddChildRootNodes(rootNode As AccessRootNode)
        For Each childRootNode In rootNode.ChildRootNodes
            AddChildRootNode(childRootNode)
        Next
    End Sub

    ''' <summary>
    ''' Each child root view builds its own subtree in its constructor, so the loop in
    ''' AddChildRootNodes materialises the whole branch.
    ''' </summary>
    Private Sub AddChildRootNode(rootNode As AccessRootNode)
        Dim nodeView As New AccessRootNodeView(rootNode)
        AccessRootNodeViews.Add(nodeView)
        Items.Add(nodeView)
    End Sub
    ' End RootNodes

    ' Menu commands
    Public ReadOnly Property AddRootNodeCommand() As CommandView
        Get
            Return _AddRootNodeCommand
        End Get
    End Property

    ''' <summary>
    ''' Failures are reported in a message box and not rethrown. Any model change made before the
    ''' exception, such as a root node already created by AddNewRootNode, stays in place.
    ''' </summary>
    Private Sub OnAddRootNodeCommand(parameter As Object)
        Try
            AddRootNode()
        Catch ex As Exception
            MessageView.Show("Exception in AccessRootNodesView.AddRootNode:" & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    ' End Menu commands

    Private Sub AddRootNode()
        ' The dialog lists the data model's items filtered to DataRootNode. A cancelled dialog or
        ' any other kind of selection fails the TypeOf test and adds nothing, since TypeOf on
        ' Nothing is False.
        Dim selectedItem = SelectAppModelItemView.ShowDialog(GetType(DataRootNode), AppModelView.DataModelView.Items)
        If TypeOf selectedItem Is DataRootNode Then
            AddRootNode(CType(selectedItem, DataRootNode))
        End If
    End Sub

    ''' <summary>
    ''' Public so that a root node can be added without the dialog. It creates the model node
    ''' through ParentNode first, then wraps it in a view, then refreshes fields.
    ''' </summary>
    Public Sub AddRootNode(dataRootNode As DataRootNode)

        Dim rootNode = ParentNode.AddNewRootNode(dataRootNode)
        Dim nodeView As New AccessRootNodeView(rootNode)
        AccessRootNodeViews.Add(nodeView)
        Items.Add(nodeView)

        ' Update table column views
        Dim accessNodeViews = AppModelView.AccessModelView.GetAttachedAccessNodeViews(dataRootNode)
        For Each accessNodeView In accessNodeViews
            accessNodeView.FieldsView.AddAccessIDFields()
        Next
    End Sub

End Class

''' <summary>
''' Conditions container of a permit: one ConditionView per condition in Permit.Conditions, plus a
''' command that creates a new condition.
''' </summary>
Public Class ConditionsView
    Inherits AppModelNodeView

    Private _Permit As Permit

    Public Sub New(permit As Permit)
        MyBase.New(permit)
        If permit Is Nothing Then
            Throw New ArgumentNullException("permit")
        End If
        Me.Permit = permit
        AddConditions(Me.Permit)
        _AddConditionCommand = New CommandView(AddressOf OnAddConditionCommand)
        _AddConditionCommand.Header = "Add Condition"
    End Sub

    Public Overrides ReadOnly Property Header() As String
        Get
            Return "Conditions"
        End Get
    End Property

    ' Properties start
    Public Property Permit() As Permit
        Get
            Return _Permit
        End Get
        Set(value As Permit)
            _Permit = value
        End Set
    End Property

    Private _AddConditionCommand As CommandView

    ' Properties end

    ' ChildNodeViews, Conditions start
    Private _ConditionViews As List(Of ConditionView)
    Public ReadOnly Property ConditionViews() As List(Of ConditionView)
        Get
            If _ConditionViews Is Nothing Then
                _ConditionViews = New List(Of ConditionView)
            End If
            Return _ConditionViews
        End Get
    End Property

    Public ReadOnly Property AddConditionCommand() As CommandView
        Get
            Return _AddConditionCommand
        End Get
    End Property

    Private Sub OnAddConditionCommand(parameter As Object)
        Try
            ' Permit.AddCondition creates the model condition and returns it. AddCondition then
            ' builds only the view, so the condition is not added to the permit twice.
            AddCondition(Permit.AddCondition())
        Catch ex As Exception
            MessageView.Show("Exception in ConditionsView.OnAddConditionCommand:" & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    Private Sub AddConditions(permit As Permit)
        For Each condition In permit.Conditions
            AddCondition(condition)
        Next
    End Sub

    ''' <summary>
    ''' Adds only the view and its list entry. The condition must already be in Permit.Conditions,
    ''' as it is for both the command and AddConditions.
    ''' </summary>
    Public Sub AddCondition(condition As ConditionParameterField)
        Dim conditionView As New ConditionView(condition)
        ConditionViews.Add(conditionView)
        Items.Add(conditionView)
    End Sub
    ' Conditions end
End Class

''' <summary>
''' Tree item of one condition parameter field; its Header follows the field's CreatorHeader.
''' </summary>
Public Class ConditionView
    Inherits AppModelNodeView

    ''' <summary>
    ''' Declared WithEvents, so assigning the field in the constructor attaches
    ''' OnConditionParameterFieldPropertyChanged to its PropertyChanged event.
    ''' </summary>
    Private WithEvents _ConditionParameterField As ConditionParameterField

    Public Sub New(parameterField As ConditionParameterField)
        MyBase.New(parameterField)
        ImageKey = "ConditionIcon"
        _ConditionParameterField = parameterField
    End Sub

    ' Properties
    Public ReadOnly Property ConditionParameterField() As ConditionParameterField
        Get
            Return _ConditionParameterField
        End Get
    End Property

    ' Event Handlers
    Private Sub OnConditionParameterFieldPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _ConditionParameterField.PropertyChanged
        ' Only CreatorHeader is relayed, as Header; other property changes of the field do not
        ' refresh this item.
        Select Case e.PropertyName
            Case "CreatorHeader"
                ' In case the node is renamed
                RaisePropertyChanged("Header")
        End Select
    End Sub

    ' AppModelView interface
    Public Overrides ReadOnly Property Header() As String
        Get
            Return ConditionParameterField.CreatorHeader
        End Get
    End Property

    Public Overrides Sub Delete()
        ' The parent item must be a ConditionsView. The condition leaves the permit's Conditions
        ' before the view leaves ConditionViews.
        Dim conditionsView = CType(Me.Node, ConditionsView)
        conditionsView.Permit.Conditions.Remove(ConditionParameterField)
        conditionsView.ConditionViews.Remove(Me)
        DeleteItem()
    End Sub

End Class

''' <summary>
''' Tree item of one permit of an access field, with a Conditions item followed by a Permissions
''' item.
''' </summary>
Public Class FieldPermitView
    Inherits AppModelNodeView

    Private _Permit As Permit

    Public Sub New(permit As Permit)
        MyBase.New(permit)
        Me.Permit = permit
        Me.ConditionsView = New ConditionsView(permit)
        Items.Add(Me.ConditionsView)
        ' Building FieldPermissionsView adds four new permissions to the permit when it has none,
        ' so constructing this view can change the model.
        PermissionsView = New FieldPermissionsView(permit)
        Items.Add(PermissionsView)
    End Sub

    Public Property Permit() As Permit
        Get
            Return _Permit
        End Get
        Set(value As Permit)
            _Permit = value
        End Set
    End Property

    Public Property PermissionsView() As FieldPermissionsView

    Public Property ConditionsView() As ConditionsView

    ''' <summary>
    ''' Any Title or ColumnName change re-raises Header so that the tree text is read again.
    ''' </summary>
    Protected Overrides Sub OnItemPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e Is Nothing Then
            Throw New ArgumentNullException("e")
        End If

        Select Case e.PropertyName
            Case "Title", "ColumnName"
                ' Title has been changed from AppModelView
                RaisePropertyChanged("Header")
        End Select
    End Sub

    ' AppModelView interface
    Public Overrides ReadOnly Property Header() As String
        Get
            ' VB compares Nothing as equal to "", so a Nothing or empty title shows the parent
            ' item's header, which is the AccessFieldView this permit belongs to. A title of
            ' spaces is shown as it is, without the Trim that AccessNodeView applies.
            If Permit.Title <> "" Then
                Return Permit.Title
            Else
                Return Node.Header
            End If
        End Get
    End Property

    Public Overrides Sub Delete()
        ' CType throws unless the parent item is an AccessFieldView. The permit is removed from
        ' the field's Permits first, then the view from PermitViews.
        Dim propertyView = CType(Me.Node, AccessFieldView)
        propertyView.AccessField.Permits.Remove(Permit)
        propertyView.PermitViews.Remove(Me)
        DeleteItem()
    End Sub

End Class

''' <summary>
''' Permissions container of a field permit.
''' </summary>
Public Class FieldPermissionsView
    Inherits AppModelNodeView

    Private _Permit As Permit

    Public Sub New(permit As Permit)
        MyBase.New(permit)
        If permit Is Nothing Then
            Throw New ArgumentNullException("permit")
        End If
        Me.Permit = permit
        AddPermissions(Me.Permit)
    End Sub

    Public Overrides ReadOnly Property Header() As String
        Get
            Return "Permissions"
        End Get
    End Property

    Public Property Permit() As Permit
        Get
            Return _Permit
        End Get
        Set(ByVal value As Permit)
            _Permit = value
        End Set
    End Property

    ' FieldPermissions
    Private _FieldPermissionViews As List(Of FieldPermissionView)
    Public ReadOnly Property FieldPermissionViews() As List(Of FieldPermissionView)
        Get
            If _FieldPermissionViews Is Nothing Then
                _FieldPermissionViews = New List(Of FieldPermissionView)
            End If
            Return _FieldPermissionViews
        End Get
    End Property

    Private Sub AddPermissions(permit As Permit)
        ' A permit with no permissions is seeded with Add, Read, Write and Delete, in that order,
        ' and AddNewPermission creates them in the model, not only on screen. A permit with even
        ' one permission is listed unchanged, so it is not topped up to four.
        If permit.Permissions.Count = 0 Then
            AddPermission(Me.Permit.AddNewPermission(ProcessType.Add))
            AddPermission(Me.Permit.AddNewPermission(ProcessType.Read))
            AddPermission(Me.Permit.AddNewPermission(ProcessType.Write))
            AddPermission(Me.Permit.AddNewPermission(ProcessType.Delete))
        Else
            For Each permission In permit.Permissions
                AddPermission(permission)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds the view only; the permission must already be in Permit.Permissions.
    ''' </summary>
    Public Sub AddPermission(permission As Permission)
        Dim permissionView As New FieldPermissionView(permission)
        FieldPermissionViews.Add(permissionView)
        Items.Add(permissionView)
    End Sub
End Class


''' <summary>
''' Leaf item for one permission of a field permit. Its icon shows the permission type and its
''' header names the process type.
''' </summary>
Public Class FieldPermissionView
    Inherits AppModelItemView

    Private _Permission As Permission

    Public Sub New(fieldPermission As Permission)
        MyBase.New(fieldPermission)
        Me.Permission = fieldPermission
        SetImageKey()
    End Sub

    ''' <summary>
    ''' Shown in the property grid as an expandable object, so the permission's own properties can
    ''' be edited there.
    ''' </summary>
    <Browsable(True)>
    <Category("FieldPermissionView")>
    <ExpandableObjectAttribute()>
    Public Property Permission() As Permission
        Get
            Return _Permission
        End Get
        Set(value As Permission)
            _Permission = value
        End Set
    End Property

    Protected Overrides Sub OnItemPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        MyBase.OnItemPropertyChanged(sender, e)
        If e Is Nothing Then
            Throw New ArgumentNullException("e")
        End If

        ' A ProcessType change alters only the header and returns. PermissionType and
        ' PermissionRoles both feed the icon; roles matter because an empty role list changes its
        ' colour.
        Select Case e.PropertyName
            Case "ProcessType"
                RaisePropertyChanged("Header")
                Return
            Case "PermissionType", "PermissionRoles"
                SetImageKey()
        End Select
    End Sub

    Private Sub SetImageKey()
        ' Yes gives a plain key, None green, No red and Roles amber, except that Roles with zero
        ' roles is red like No. A value outside these cases leaves the previous icon in place,
        ' whereas AccessNodeView throws in that situation.
        Select Case Permission.PermissionType
            Case PermissionType.Yes
                Me.ImageKey = "KeyIcon"
            Case PermissionType.None
                Me.ImageKey = "KeyGreenIcon"
            Case PermissionType.No
                Me.ImageKey = "KeyRedIcon"
            Case PermissionType.Roles
                If Permission.PermissionRoles.Roles.Count = 0 Then
                    Me.ImageKey = "KeyRedIcon"
                Else
                    Me.ImageKey = "KeyAmberIcon"
                End If
        End Select
    End Sub

    ' IsActive
    Private _IsActive As Boolean
    ''' <summary>
    ''' Raises IsActive only when the value actually changes; setting the same value twice notifies
    ''' once.
    ''' </summary>
    Public Property IsActive() As Boolean
        Get
            Return _IsActive
        End Get
        Set(value As Boolean)
            If _IsActive <> value Then
                _IsActive = value
                RaisePropertyChanged("IsActive")
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property Header() As String
        Get
            ' ProcessType is nullable. With a value, the header is its enum name, for example
            ' Read; without one, it is a placeholder text.
            If Permission.ProcessType.HasValue Then
                Return Permission.ProcessType.ToString
            Else
                Return "[No ProcessType defined]"
            End If
        End Get
    End Property

    Public Overrides Sub Delete()
        ' CType throws unless the parent item is a FieldPermissionsView.
        Dim permissionView = CType(Me.Node, FieldPermissionsView)
        permissionView.Permit.Permissions.Remove(Permission)
        permissionView.FieldPermissionViews.Remove(Me)
        DeleteItem()
    End Sub
End Class

''' <summary>
''' Permissions container of an access node's permit; it is the node-level counterpart of
''' FieldPermissionsView.
''' </summary>
Public Class NodePermissionsView
    Inherits AppModelNodeView

    Private _Permit As Permit

    Public Sub New(permit As Permit)
        MyBase.New(permit)
        If permit Is Nothing Then
            Throw New ArgumentNullException("permit")
        End If
        Me.Permit = permit
        AddNodePermissions(Me.Permit)
    End Sub

    Public Overrides ReadOnly Property Header() As String
        Get
            Return "Permissions"
        End Get
    End Property

    Public Property Permit() As Permit
        Get
            Return _Permit
        End Get
        Set(ByVal value As Permit)
            _Permit = value
        End Set
    End Property

    ' NodePermissions
    Private _NodePermissionViews As List(Of NodePermissionView)
    Public ReadOnly Property NodePermissionViews() As List(Of NodePermissionView)
        Get
            If _NodePermissionViews Is Nothing Then
                _NodePermissionViews = New List(Of NodePermissionView)
            End If
            Return _NodePermissionViews
        End Get
    End Property

    Private Sub AddNodePermissions(permit As Permit)
        ' A permit with no permissions is given Add, Read, Write, Delete, Export and History
        ' here. Search is added as well when AccessNode.IsAccessModelNode is true, giving seven
        ' entries instead of six.
        If permit.Permissions.Count = 0 Then
            AddPermission(Me.Permit.AddNewPermission(ProcessType.Add))
            AddPermission(Me.Permit.AddNewPermission(ProcessType.Read))
            AddPermission(Me.Permit.AddNewPermission(ProcessType.Write))
            AddPermission(Me.Permit.AddNewPermission(ProcessType.Delete))
            AddPermission(Me.Permit.AddNewPermission(ProcessType.Export))
            AddPermission(Me.Permit.AddNewPermission(ProcessType.History))
            If Me.Permit.AccessNode.IsAccessModelNode Then
                'Permission to search does not exist for RootNode.
                AddPermission(Me.Permit.AddNewPermission(ProcessType.Search))
            End If
        Else
            ' Add existing permissions
            For Each permission In permit.Permissions
                ' Existing permissions are listed as they are; a non-empty permit is not completed
                ' with the default set here.
                AddPermission(permission)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds the view only; the permission is expected to be in Permit.Permissions already.
    ''' </summary>
    Public Sub AddPermission(permission As Permission)
        Dim permissionView As New NodePermissionView(permission)
        NodePermissionViews.Add(permissionView)
        Items.Add(permissionView)
    End Sub
End Class


''' <summary>
''' Leaf item for one permission of a node permit. Its icon and header follow the same rules as
''' FieldPermissionView.
''' </summary>
Public Class NodePermissionView
    Inherits AppModelItemView

    Private _Permission As Permission

    Public Sub New(permission As Permission)
        MyBase.New(permission)
        Me.Permission = permission
        SetImageKey()
    End Sub

    <Browsable(True)>
    <Category("NodePermissionView")>
    <ExpandableObjectAttribute()>
    Public Property Permission() As Permission
        Get
            Return _Permission
        End Get
        Set(value As Permission)
            _Permission = value
        End Set
    End Property

    Protected Overrides Sub OnItemPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        MyBase.OnItemPropertyChanged(sender, e)
        If e Is Nothing Then
            Throw New ArgumentNullException("e")
        End If

        Select Case e.PropertyName
            Case "ProcessType"
                RaisePropertyChanged("Header")
                Return
            Case "PermissionType", "PermissionRoles"
                SetImageKey()
        End Select
    End Sub

    ''' <summary>
    ''' Same mapping as FieldPermissionView.SetImageKey: Roles turns red when its role list is
    ''' empty, and unlisted values keep the previous icon.
    ''' </summary>
    Private Sub SetImageKey()
        Select Case Permission.PermissionType
            Case PermissionType.Yes
                Me.ImageKey = "KeyIcon"
            Case PermissionType.None
                Me.ImageKey = "KeyGreenIcon"
            Case PermissionType.No
                Me.ImageKey = "KeyRedIcon"
            Case PermissionType.Roles
                If Permission.PermissionRoles.Roles.Count = 0 Then
                    Me.ImageKey = "KeyRedIcon"
                Else
                    Me.ImageKey = "KeyAmberIcon"
                End If
        End Select
    End Sub

    ' IsActive
    Private _IsActive As Boolean
    Public Property IsActive() As Boolean
        Get
            Return _IsActive
        End Get
        Set(value As Boolean)
            If _IsActive <> value Then
                _IsActive = value
                RaisePropertyChanged("IsActive")
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property Header() As String
        Get
            If Permission.ProcessType.HasValue Then
                Return Permission.ProcessType.ToString
            Else
                Return "[No ProcessType defined]"
            End If
        End Get
    End Property

    Public Overrides Sub Delete()
        ' CType throws unless the parent item is a NodePermissionsView. The permission is removed
        ' from the permit before the view leaves NodePermissionViews.
        Dim permissionView = CType(Me.Node, NodePermissionsView)
        permissionView.Permit.Permissions.Remove(Me.Permission)
        permissionView.NodePermissionViews.Remove(Me)
        DeleteItem()
    End Sub
End Class

' class ParameterDataFieldView
Public Class ParameterDataFieldView
    Inherits AppModelItemView

    ''' <summary>
    ''' Declared WithEvents, so assigning it in the constructor attaches OnConditionPropertyChanged,
    ''' which relays the field's Header change as this item's Header.
    ''' </summary>
    Private WithEvents _Condition As ParameterField

    Public Sub New(parameterField As ParameterField)
        MyBase.New(parameterField)
        _Condition = parameterField
    End Sub

    ' Properties
    Public ReadOnly Property Condition() As ParameterField
        Get
            Return _Condition
        End Get
    End Property

    ' Event Handlers
    Private Sub OnConditionPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _Condition.PropertyChanged
        Select Case e.PropertyName
            Case "Header"
                ' In case the node is renamed
                RaisePropertyChanged("Header")
        End Select
    End Sub

    ' AppModelView interface
    Public Overrides ReadOnly Property Header() As String
        Get
            Return Condition.Header
        End Get
    End Property

End Class

''' <summary>
''' Lists the child access nodes of an access node, in the order of its ChildNodes, and adds new
''' ones for child data nodes.
''' </summary>
Public Class AccessNodesView
    Inherits AppModelNodeView

    ''' <summary>
    ''' The container shares its parent view's AccessNode, which lets Delete in a child
    ''' AccessNodeView reach the parent node's ChildNodes. Each existing child node gets an
    ''' AccessNodeView, which builds that child's subtree in turn.
    ''' </summary>
    Public Sub New(parentView As AccessNodeView)
        MyBase.New(parentView.AccessNode)
        AccessNode = parentView.AccessNode
        For Each childNode In AccessNode.ChildNodes
            AddAccessNodeView(childNode)
        Next
        ' _AddChildNodeCommand is the backing field that VB provides for the ReadOnly
        ' auto-property AddChildNodeCommand, so this assignment sets that property.
        _AddChildNodeCommand = New CommandView(AddressOf OnAddChildNodeCommand)
        _AddChildNodeCommand.Header = "Add Child Node"
    End Sub

    Public Overrides ReadOnly Property Header As String
        Get
            Return "Child Nodes"
        End Get
    End Property

    Public Property AccessNode As AccessNode

    ''' <summary>
    ''' Initialised inline, so the list exists before the constructor loop adds to it.
    ''' </summary>
    Public ReadOnly Property AccessNodeViews As New List(Of AccessNodeView)

    Private Sub AddAccessNodeView(childNode As AccessNode)
        Dim view As New AccessNodeView(childNode)
        AccessNodeViews.Add(view)
        Items.Add(view)
    End Sub

    Public ReadOnly Property AddChildNodeCommand As CommandView
    Private Sub OnAddChildNodeCommand(parameter As Object)
        Try
            ' The choices come from a DataNodeView built over this node's data node just for the
            ' dialog. A cancelled dialog or a non-DataNode selection adds nothing.
            Dim selectedItem = SelectAppModelItemView.ShowDialog(GetType(DataNode), New DataNodeView(AccessNode.DataNode).Items)
            If TypeOf selectedItem Is DataNode Then
                ' AddNewChildNode creates the model child and returns it, and the view is then
                ' made from that result.
                AddAccessNodeView(AccessNode.AddNewChildNode(CType(selectedItem, DataNode)))
            End If
        Catch ex As Exception
            MessageView.Show("Exception in AccessNodesView.OnAddChildNodeCommand:" & vbCrLf & ex.Message, ex)
        End Try
    End Sub

End Class

''' <summary>
''' Lists the access fields of an access node, in the order of its Fields.
''' </summary>
Public Class AccessFieldsView
    Inherits AppModelNodeView

    ''' <summary>
    ''' Each field gets an AccessFieldView, which in turn lists the field's permits and their
    ''' subtrees.
    ''' </summary>
    Public Sub New(accessNode As AccessNode)
        MyBase.New(accessNode)
        Me.AccessNode = accessNode
        For Each field In accessNode.Fields
            AddAccessFieldView(field)
        Next
        _AddAccessFieldCommand = New CommandView(AddressOf OnAddAccessFieldCommand)
        _AddAccessFieldCommand.Header = "Add Access Field"
    End Sub

    Public Overrides ReadOnly Property Header As String
        Get
            Return "Fields"
        End Get
    End Property

    Public Property AccessNode As AccessNode

    Public ReadOnly Property AccessFieldViews As New List(Of AccessFieldView)

    Private Sub AddAccessFieldView(field As AccessField)
        Dim view As New AccessFieldView(field)
        AccessFieldViews.Add(view)
        Items.Add(view)
    End Sub

    ''' <summary>
    ''' Creates the access field in the model through AddNewAccessField and then adds its view;
    ''' unlike AddAccessIDFields, this adds whatever field it is given.
    ''' </summary>
    Public Sub AddAccessField(dataField As DataField)
        AddAccessFieldView(AccessNode.AddNewAccessField(dataField))
    End Sub

    ''' <summary>
    ''' Gives access to the ID fields of the data node that have no access field yet.
    ''' </summary>
    Public Sub AddAccessIDFields()
        For Each idField In AccessNode.DataNode.IDFields
            ' Fields are matched by reference with Is. For example, with ID fields A and B and an
            ' existing access field for A, only B is added, and a second call adds nothing.
            If Not AccessNode.Fields.Any(Function(f) f.DataField Is idField) Then AddAccessField(idField)
        Next
    End Sub

    Public ReadOnly Property AddAccessFieldCommand As CommandView
    Private Sub OnAddAccessFieldCommand(parameter As Object)
        Try
            ' The dialog offers these three types as selectable; only a selection that is a
            ' DataField instance becomes an access field.
            Dim types As New List(Of Type) From {GetType(DataField), GetType(IDDataField), GetType(StandardDataField)}
            Dim selectedItem = SelectAppModelItemView.ShowDialog(types, New DataNodeView(AccessNode.DataNode).Items)
            If TypeOf selectedItem Is DataField Then AddAccessField(CType(selectedItem, DataField))
        Catch ex As Exception
            MessageView.Show("Exception in AccessFieldsView.OnAddAccessFieldCommand:" & vbCrLf & ex.Message, ex)
        End Try
    End Sub

End Class

''' <summary>
''' Tree item of one access field, holding its permits.
''' </summary>
Public Class AccessFieldView
    Inherits AppModelNodeView

    ''' <summary>
    ''' Each existing permit gets a FieldPermitView, so the conditions and permissions below it are
    ''' built now as well.
    ''' </summary>
    Public Sub New(accessField As AccessField)
        MyBase.New(accessField)
        Me.AccessField = accessField
        For Each permit In accessField.Permits
            AddPermitView(permit)
        Next
        _AddPermitCommand = New CommandView(AddressOf OnAddPermitCommand)
        _AddPermitCommand.Header = "Add Permit"
    End Sub

    ''' <summary>
    ''' Visible in the property grid and expandable, so the access field's own properties can be
    ''' edited there.
    ''' </summary>
    <Browsable(True), Category("AccessFieldView"), ExpandableObject()>
    Public Property AccessField As AccessField

    Public ReadOnly Property PermitViews As New List(Of FieldPermitView)

    Private Sub AddPermitView(permit As Permit)
        Dim view As New FieldPermitView(permit)
        PermitViews.Add(view)
        Items.Add(view)
    End Sub

    Public ReadOnly Property AddPermitCommand As CommandView
    Private Sub OnAddPermitCommand(parameter As Object)
        Try
            ' AddNewPermit creates the model permit. The new FieldPermitView then seeds it with
            ' four permissions through FieldPermissionsView if it has none.
            AddPermitView(AccessField.AddNewPermit())
        Catch ex As Exception
            MessageView.Show("Exception in AccessFieldView.OnAddPermitCommand:" & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' The parent item must be an AccessFieldsView. The field leaves the node's Fields before the
    ''' view leaves the view list.
    ''' </summary>
    Public Overrides Sub Delete()
        With CType(Node, AccessFieldsView)
            .AccessNode.Fields.Remove(AccessField)
            .AccessFieldViews.Remove(Me)
        End With
        DeleteItem()
    End Sub

End Class
