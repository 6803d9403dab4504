' Builds the editor tree views over the component and access models, where each view mirrors one
' model collection as child Items. ComponentNodeView lists a node's definitions as
' ComponentDefinitionViews, which inherit ComponentNodeView and so recursively build their own
' sub-definitions. Cut and paste moves a definition through the one clipboard held by
' ComponentModelView, whose change event re-evaluates each node's Paste command between
' OnAppModelViewLoaded and OnDeleted. NodePermitsView and NodePermitView do the same for an access
' node's permits, and AccessModelView holds one view per model node and can search its subtree for
' views bound to a given data node or field.
Imports GALNOTIA.ApplicationModel
Imports M4View.Common
Imports M4View.Messaging
Imports System.ComponentModel

#Region "Add Node View(s) here"
Public Class ComponentNodeView
    Inherits AppModelNodeView

    Public ParentView As ComponentNodeView

    Public ComponentNode As ComponentNode

    Public Sub New(componentModel As ComponentNode)
        ' The base constructor runs before the null check, so it receives the argument even when
        ' it is Nothing.
        MyBase.New(componentModel)
        If componentModel Is Nothing Then Throw New ArgumentNullException("componentModel")
        ComponentNode = componentModel

        ' Child views are built from the model's current definitions before the commands exist.
        AddDefinitions(ComponentNode)

        _AddDefinitionCommand = New CommandView(AddressOf OnAddDefinitionCommand)
        _AddDefinitionCommand.Header = "Add Component"

        _PasteDefinitionCommand = New CommandView(AddressOf OnPasteDefinitionCommand)
        ' Paste stays disabled until a clipboard change event enables it.
        _PasteDefinitionCommand.IsEnabled = False
        _PasteDefinitionCommand.Header = "Paste Component"

    End Sub

    Public Overrides Sub OnAppModelViewLoaded()
        ' Subscribed here rather than in the constructor because the handler needs AppModelView,
        ' which is reached only once the tree is loaded.
        AddHandler AppModelView.ComponentModelView.DefinitionViewClipboardChanged, AddressOf OnDefinitionViewClipboardChanged
    End Sub

    Public Overrides Sub OnDeleted()
        ' Unhooks so the clipboard owner no longer calls into a deleted node.
        RemoveHandler AppModelView.ComponentModelView.DefinitionViewClipboardChanged, AddressOf OnDefinitionViewClipboardChanged
    End Sub

    Private Sub OnDefinitionViewClipboardChanged()
        ' For example, when definition A under node N is cut: N is refused because A is among its
        ' children, A is refused because it is itself, and a child B of A is refused because it is
        ' among A's descendants. A sibling of N is allowed.
        If AppModelView.ComponentModelView.DefinitionViewClipboard Is Nothing Then
            PasteDefinitionCommand.IsEnabled = False
        Else
            ' A cut item that is among this node's child items cannot be pasted here. Moving a
            ' definition under itself or under one of its own descendants is refused too.
            If GetAllChildItems().Contains(AppModelView.ComponentModelView.DefinitionViewClipboard) OrElse
                AppModelView.ComponentModelView.DefinitionViewClipboard Is Me OrElse
                AppModelView.ComponentModelView.DefinitionViewClipboard.GetAllChildItems().Contains(Me) Then
                PasteDefinitionCommand.IsEnabled = False
            Else
                PasteDefinitionCommand.IsEnabled = True
            End If
        End If
    End Sub


    Public ReadOnly Property DefinitionViews As List(Of ComponentDefinitionView)
        Get
            ' Created lazily. It runs parallel to Items, and AddDefinition and Delete keep the two
            ' in step.
            If _Definitions Is Nothing Then _Definitions = New List(Of ComponentDefinitionView)
            Return _Definitions
        End Get
    End Property
    Private _Definitions As List(Of ComponentDefinitionView)

    Private _AddDefinitionCommand As CommandView
    Public ReadOnly Property AddDefinitionCommand As CommandView
        Get
            Return _AddDefinitionCommand
        End Get
    End Property

    ''' <summary>
    ''' The model creates the new definition and the view wraps it. Any failure is shown as a
    ''' message instead of propagating out of the command.
    ''' </summary>
    Private Sub OnAddDefinitionCommand(parameter As Object)
        Try
            AddDefinition(ComponentNode.AddNewDefinition)
        Catch ex As Exception
            MessageView.Show("Exception in ComponentNodeView.OnAddDefinitionCommand:" & vbCrLf & ex.Message, ex)
        End Try
    End Sub


    Private Sub AddDefinitions(componentNode As ComponentNode)
        For Each d In componentNode.Definitions
            AddDefinition(d)
        Next
    End Sub
    Private Sub AddDefinition(definiton As ComponentDefinition)
        ' Building the view also builds views for the definition's own sub-definitions, because
        ' ComponentDefinitionView is a ComponentNodeView.
        Dim definitionView As New ComponentDefinitionView(definiton)
        DefinitionViews.Add(definitionView)
        Me.Items.Add(definitionView)
    End Sub

    Private _PasteDefinitionCommand As CommandView
    Public ReadOnly Property PasteDefinitionCommand As CommandView
        Get
            Return _PasteDefinitionCommand
        End Get
    End Property

    Private Sub OnPasteDefinitionCommand(parameter As Object)
        Try
            PasteDefinition()
        Catch ex As Exception
            MessageView.Show("Exception in ComponentNodeView.OnPasteDefinitionCommand:" & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Moves the model object first, removing it from the old parent and then appending it here, so
    ''' it is never in both lists. It then builds a fresh view subtree under this node and removes
    ''' the old view.
    ''' </summary>
    Private Sub PasteDefinition()
        Dim definitionView As ComponentDefinitionView = AppModelView.ComponentModelView.DefinitionViewClipboard
        If definitionView Is Nothing Then
            MessageView.Show("No component selected.", MessageSeverity.Info)
            Return
        End If
        ' The cut view's parent in the tree, which owns the definition in the model.
        Dim parentNode As ComponentNodeView = definitionView.Node
        parentNode.ComponentNode.Definitions.Remove(definitionView.Definition)
        Me.ComponentNode.Definitions.Add(definitionView.Definition)
        AddDefinition(definitionView.Definition)
        definitionView.Delete()
        ' Clearing the clipboard also resets the moved view's IsInactive flag in the setter and
        ' raises the change event, which disables Paste on every listening node.
        AppModelView.ComponentModelView.DefinitionViewClipboard = Nothing

    End Sub

End Class

Public Class ComponentModelView
    Inherits ComponentNodeView

    Public Sub New(componentModel As ComponentModel)
        ' The root passes its ComponentModel to ComponentNodeView, so the model's top-level
        ' definitions appear directly under it.
        MyBase.New(componentModel)
        Me.ComponentModel = componentModel
    End Sub

    Public Shadows Property ComponentModel As ComponentModel

    Public Event DefinitionViewClipboardChanged()
    Public Property DefinitionViewClipboard As ComponentDefinitionView
        Get
            Return _DefinitionViewClipboard
        End Get
        Set(value As ComponentDefinitionView)
            ' Before replacing, restores the previous cut item so only the current one is shown
            ' inactive. For example, cutting A and then B leaves A active and B inactive. The
            ' event is raised even when the same value is set again.
            If _DefinitionViewClipboard IsNot Nothing Then _DefinitionViewClipboard.IsInactive = False
            _DefinitionViewClipboard = value
            RaiseEvent DefinitionViewClipboardChanged()
        End Set
    End Property
    Private _DefinitionViewClipboard As ComponentDefinitionView


    Public Overrides ReadOnly Property Header As String
        Get
            Return "Components"
        End Get
    End Property

End Class

Public Class ComponentDefinitionView
    Inherits ComponentNodeView

    Public Sub New(definition As ComponentDefinition)
        MyBase.New(definition)
        Me.Definition = definition

        Me.ImageKey = "PuzzleIcon"
        ' Allows the tree to reorder this view; OnMoved applies each reorder to the model.
        _CanMove = True

        _CutDefinitionCommand = New CommandView(AddressOf OnCutDefinitionCommand)
        _CutDefinitionCommand.Header = "Cut"

    End Sub

    Public Overrides Sub OnMoved(oldIndex As Integer, newIndex As Integer)
        ' Applies the same index move to the owning node's Definitions, so model order follows
        ' view order. The indices must therefore match between the parent's Items and Definitions.
        Definition.ComponentNode.Definitions.Move(oldIndex, newIndex)
    End Sub


    Public Property Definition As ComponentDefinition

    Private _CutDefinitionCommand As CommandView
    Public ReadOnly Property CutDefinitionCommand As CommandView
        Get
            Return _CutDefinitionCommand
        End Get
    End Property

    Private Sub OnCutDefinitionCommand(parameter As Object)
        Try
            CutDefinition()
        Catch ex As Exception
            MessageView.Show("Exception in ComponentDefinitionView.OnCutDefinitionCommand:" & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    Private Sub CutDefinition()

        ' The clipboard is set before marking this view inactive, because the setter resets the
        ' previous item's IsInactive. If this view was already the clipboard item, the reverse
        ' order would leave it active.
        AppModelView.ComponentModelView.DefinitionViewClipboard = Me
        Me.IsInactive = True

    End Sub


    Public Overrides Sub Delete()
        ' Removes the definition from the parent's model list and from the parent's
        ' DefinitionViews, then removes this view from the tree.
        Dim parentView As ComponentNodeView = Me.Node
        parentView.ComponentNode.Definitions.Remove(Me.Definition)
        parentView.DefinitionViews.Remove(Me)
        Me.DeleteItem()
    End Sub

End Class

Public Class NodePermitsView
    Inherits AppModelNodeView

    Public Sub New(accessNode As AccessNode)
        MyBase.New(accessNode)
        If accessNode Is Nothing Then Throw New ArgumentNullException("accessNode")
        Me.AccessNode = accessNode
        ' Builds one NodePermitView per existing permit before the Add command is created.
        AddPermits(accessNode)

        _AddPermitCommand = New CommandView(AddressOf OnAddPermitCommand)
        _AddPermitCommand.Header = "Add Permit"
    End Sub

    Public Overrides ReadOnly Property Header As String
        Get
            Return "Permits"
        End Get
    End Property

    Public Property AccessNode As AccessNode
    Public ReadOnly Property PermitViews As List(Of NodePermitView)
        Get
            If _PermitViews Is Nothing Then _PermitViews = New List(Of NodePermitView)
            Return _PermitViews
        End Get
    End Property
    Private _PermitViews As List(Of NodePermitView)

    Private _AddPermitCommand As CommandView
    Public ReadOnly Property AddPermitCommand As CommandView
        Get
            Return _AddPermitCommand
        End Get
    End Property

    Private Sub OnAddPermitCommand(parameter As Object)
        Try
            AddPermit()
        Catch ex As Exception
            MessageView.Show("Exception in NodePermitsView.OnAddPermitCommand:" & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    Private Sub AddPermits(node As AccessNode)
        For Each permit In node.Permits
            AddPermit(permit)
        Next
    End Sub
    ''' <summary>
    ''' Asks the access node to create a new permit, then shows it. The overload below only wraps a
    ''' permit that already exists.
    ''' </summary>
    Public Sub AddPermit()
        Dim permit = AccessNode.AddNewPermit
        AddPermit(permit)
    End Sub
    Public Sub AddPermit(permit As Permit)
        Dim permitView As New NodePermitView(permit)
        PermitViews.Add(permitView)
        Me.Items.Add(permitView)
    End Sub

End Class

Public Class NodePermitView
    Inherits AppModelNodeView

    ''' <summary>
    ''' Each permit view gets two fixed children: conditions first, then permissions.
    ''' </summary>
    Public Sub New(permit As Permit)
        MyBase.New(permit)
        Me.Permit = permit

        ConditionsView = New ConditionsView(permit)
        Me.Items.Add(ConditionsView)

        PermissionsView = New NodePermissionsView(permit)
        Me.Items.Add(PermissionsView)

        _CanMove = True

    End Sub

    Public Property PermissionsView As NodePermissionsView
    Public Property ConditionsView As ConditionsView
    Public Property Permit As Permit

    Protected Overrides Sub OnItemPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' A child's Title or ColumnName change can alter this header, so it is re-announced; other
        ' names are ignored.
        If e Is Nothing Then Throw New ArgumentNullException("e")
        Select Case e.PropertyName
            Case "Title", "ColumnName"
                RaisePropertyChanged("Header")
        End Select
    End Sub

    Public Overrides Sub OnMoved(oldIndex As Integer, newIndex As Integer)
        ' Mirrors the tree reorder in the access node's Permits, keeping both orders aligned.
        Permit.AccessNode.Permits.Move(oldIndex, newIndex)
    End Sub

    Public Overrides ReadOnly Property Header As String
        Get
            Dim result As String
            ' A permit without a title falls back to the title of its access node's data node. A
            ' Nothing title compares equal to "" in Visual Basic and also falls back.
            If Permit.Title <> "" Then
                result = Permit.Title
            Else
                result = Permit.AccessNode.DataNode.Title
            End If
            Return result
        End Get
    End Property

    Public Overrides Sub Delete()
        ' Removes the permit from the model and from PermitViews, then removes this view from the
        ' tree.
        Dim parentView As NodePermitsView = Me.Node
        parentView.AccessNode.Permits.Remove(Me.Permit)
        parentView.PermitViews.Remove(Me)
        Me.DeleteItem()
    End Sub

End Class
#End Region

''' <summary>
''' Tree node of the access model. Items holds one AccessModelNodeView per model node, in the order
''' of AccessModelNodes.
''' </summary>
Public Class AccessModelView
    Inherits AppModelNodeView

    Public Sub New(accessModel As AccessModel)
        MyBase.New(accessModel)
        Me.AccessModel = accessModel
        ' One AccessModelNodeView per model node, added in the model's order.
        For Each modelNode In accessModel.AccessModelNodes
            AddModelNodeView(modelNode)
        Next
        ' Assigns the backing field of the read-only auto-property AddModelNodeCommand, which can
        ' only be set inside the class.
        _AddModelNodeCommand = New CommandView(AddressOf OnAddModelNodeCommand)
        _AddModelNodeCommand.Header = "Add Model Node"
    End Sub

    Public Property AccessModel As AccessModel

    Private Sub AddModelNodeView(modelNode As AccessModelNode)
        Items.Add(New AccessModelNodeView(modelNode))
    End Sub

    Public ReadOnly Property AddModelNodeCommand As CommandView
    Private Sub OnAddModelNodeCommand(parameter As Object)
        Try
            ' Lets the user pick an item of type DataRootNode from the data model's items. Any
            ' other result, including Nothing from a cancelled dialog, fails the TypeOf test, so
            ' nothing is added.
            Dim selectedItem = M4CreatorView.Common.SelectAppModelItemView.ShowDialog(GetType(DataRootNode), AppModelView.DataModelView.Items)
            If TypeOf selectedItem Is DataRootNode Then
                AddModelNodeView(AccessModel.AddNewModelNode(CType(selectedItem, DataRootNode)))
            End If
        Catch ex As Exception
            MessageView.Show("Exception in AccessModelView.OnAddModelNodeCommand:" & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every access node view in this tree whose access node is built on dataNode.
    ''' </summary>
    Public Function GetAttachedAccessNodeViews(dataNode As DataNode) As List(Of AccessNodeView)
        ' Searches the whole subtree and compares by reference, returning a new list on each call;
        ' an empty list means no view uses dataNode.
        Return GetAllChildItems.OfType(Of AccessNodeView).Where(Function(v) v.AccessNode.DataNode Is dataNode).ToList()
    End Function

    ''' <summary>
    ''' Every access field view in this tree whose access field gives access to dataField.
    ''' </summary>
    Public Function GetAttachedAccessFieldViews(dataField As DataField) As List(Of AccessFieldView)
        ' Matches on the identical DataField instance, not an equal one, and returns an empty list
        ' when no field view uses it.
        Return GetAllChildItems.OfType(Of AccessFieldView).Where(Function(v) v.AccessField.DataField Is dataField).ToList()
    End Function

End Class
