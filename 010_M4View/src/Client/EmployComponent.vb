Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports GALNOTIA.ApplicationModel

Namespace Client

    ''' <summary>
    ''' Base of the client components that work on the records of one access model node. The node
    ''' is stored with the model; the component's views come with OnLoading.
    ''' </summary>
    <DataContract()>
    Public Class EmployComponent
        Implements IViewComponent, ITemplate

        ''' <summary>
        ''' One event carries both the component's own changes and the changes forwarded from its
        ''' access model node.
        ''' </summary>
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Overridable Sub RaisePropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        ''' <summary>
        ''' This overload lets a forwarded change keep the node as sender, instead of the component.
        ''' </summary>
        Protected Overridable Sub RaisePropertyChanged(sender As Object, propertyName As String)
            RaiseEvent PropertyChanged(sender, New PropertyChangedEventArgs(propertyName))
        End Sub

        ''' <summary>
        ''' AppModel, ComponentDefinition and ComponentView are not serialized. They must be set at
        ''' run time, and OnLoading sets ComponentView.
        ''' </summary>
        <IgnoreDataMember, Browsable(False)>
        Public Property AppModel As AppModel Implements GALNOTIA.ApplicationModel.IComponent.AppModel

        <IgnoreDataMember, Browsable(False)>
        Public Property ComponentDefinition As ComponentDefinition Implements GALNOTIA.ApplicationModel.IComponent.ComponentDefinition

        <IgnoreDataMember, Browsable(False)>
        Public Property ComponentView As ComponentView Implements IViewComponent.ComponentView

        ''' <summary>
        ''' WithEvents rewires the handler when the property assigns a new node. Only the current
        ''' node's changes are forwarded, and setting Nothing stops forwarding.
        ''' </summary>
        Private WithEvents _AccessModelNode As AccessModelNode

        <DataMember(), Browsable(True), Category("EmployComponent"), Description("Access model node whose records the component shows.")>
        Public Property AccessModelNode As AccessModelNode
            Get
                Return _AccessModelNode
            End Get
            Set(value As AccessModelNode)
                _AccessModelNode = value
                RaisePropertyChanged("AccessModelNode")
            End Set
        End Property

        ''' <summary>
        ''' A node change to "Header" arrives as "AccessModelNode.Header", with the node as sender,
        ''' so listeners can tell it from the component's own properties.
        ''' </summary>
        Private Sub OnAccessModelNodePropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _AccessModelNode.PropertyChanged
            RaisePropertyChanged(sender, "AccessModelNode." & e.PropertyName)
        End Sub

        ''' <summary>
        ''' The base class has no control, and derived components override this to supply one.
        ''' </summary>
        <IgnoreDataMember, Browsable(False)>
        Public Overridable ReadOnly Property Control As Object Implements GALNOTIA.ApplicationModel.IComponent.Control
            Get
                Return Nothing
            End Get
        End Property

        Private _MenuItems As ObservableCollection(Of MenuData)
        <IgnoreDataMember, Browsable(False)>
        Public ReadOnly Property MenuItems As ObservableCollection(Of MenuData) Implements GALNOTIA.ApplicationModel.IComponent.MenuItems
            Get
                ' The list is created on first read rather than by an initializer, because
                ' DataContract deserialization does not run constructors or field initializers,
                ' and the field would otherwise stay Nothing.
                If _MenuItems Is Nothing Then _MenuItems = New ObservableCollection(Of MenuData)
                Return _MenuItems
            End Get
        End Property

        Public Overridable Sub OnClosing(ByRef cancel As Boolean) Implements GALNOTIA.ApplicationModel.IComponent.OnClosing
        End Sub

        ''' <summary>
        ''' Overrides should call the base so that ComponentView is set. CloseChildItems
        ''' dereferences ComponentView and throws if OnLoading never ran.
        ''' </summary>
        Public Overridable Sub OnLoading(view As ComponentView) Implements IViewComponent.OnLoading
            ComponentView = view
        End Sub

        Public Overridable Function TemplateCopy() As ITemplate Implements ITemplate.TemplateCopy
            ' MemberwiseClone copies fields by reference, so the copy shares the same
            ' AccessModelNode, AppModel and, once created, the same MenuItems collection.
            Return CType(MemberwiseClone(), ITemplate)
        End Function

        ''' <summary>Closes the views below the component's node that belong to the component type.</summary>
        Protected Sub CloseChildItems(componentTypeID As Guid)
            ' Matches are collected into a list before any view closes. Closing a view takes its
            ' subtree out of the tree, and a match nested in that subtree is still closed in its
            ' own turn.
            For Each view In ComponentView.GetAllChildItems().Where(Function(v) v.ComponentTypeID = componentTypeID).ToList()
                view.Close()
            Next
        End Sub

    End Class
End Namespace
