Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports M4View.Common

Namespace Client

    ''' <summary>
    ''' A node of the client's navigation tree. A child is added to its parent's ChildItems when it
    ''' is created and takes the parent's ComponentTypeID, so a component finds the views it opened.
    ''' </summary>
    Public Class ComponentView
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        ''' <summary>A root node for a component of the client model.</summary>
        Public Sub New(componentTypeID As Guid)
            Me.ComponentTypeID = componentTypeID
        End Sub

        Public Sub New(parent As ComponentView)
            Me.New(parent, If(parent Is Nothing, Guid.Empty, parent.ComponentTypeID))
        End Sub

        ''' <summary>A child node that belongs to a component type of its own.</summary>
        Public Sub New(parent As ComponentView, componentTypeID As Guid)
            Me.Parent = parent
            Me.ComponentTypeID = componentTypeID
            If parent IsNot Nothing Then parent.ChildItems.Add(Me)
        End Sub

        Public ReadOnly Property ComponentTypeID As Guid

        Public ReadOnly Property Parent As ComponentView

        Public ReadOnly Property ChildItems As New ObservableCollection(Of ComponentView)

        Public ReadOnly Property ContextMenuItems As New ObservableCollection(Of CommandView)

        Private _Header As String
        Public Overridable Property Header As String
            Get
                Return _Header
            End Get
            Set(value As String)
                _Header = value
                RaisePropertyChanged("Header")
            End Set
        End Property

        Private _Component As IViewComponent
        Public Property Component As IViewComponent
            Get
                Return _Component
            End Get
            Set(value As IViewComponent)
                _Component = value
                RaisePropertyChanged("Component")
            End Set
        End Property

        Private _IsExpanded As Boolean
        Public Property IsExpanded As Boolean
            Get
                Return _IsExpanded
            End Get
            Set(value As Boolean)
                _IsExpanded = value
                RaisePropertyChanged("IsExpanded")
            End Set
        End Property

        Private _IsSelected As Boolean
        Public Property IsSelected As Boolean
            Get
                Return _IsSelected
            End Get
            Set(value As Boolean)
                _IsSelected = value
                RaisePropertyChanged("IsSelected")
            End Set
        End Property

        ''' <summary>Takes the node and its children out of the tree.</summary>
        Public Overridable Sub Close()
            If Parent IsNot Nothing Then Parent.ChildItems.Remove(Me)
        End Sub

        ''' <summary>Every node below this one, each parent before its children.</summary>
        Public Function GetAllChildItems() As List(Of ComponentView)
            Dim result As New List(Of ComponentView)
            For Each child In ChildItems
                result.Add(child)
                result.AddRange(child.GetAllChildItems())
            Next
            Return result
        End Function

        ''' <summary>True when a node below this one belongs to the component type.</summary>
        Public Function ContainsView(componentTypeID As Guid) As Boolean
            Return GetAllChildItems().Any(Function(view) view.ComponentTypeID = componentTypeID)
        End Function

    End Class
End Namespace
