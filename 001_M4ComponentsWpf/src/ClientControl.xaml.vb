Imports System.Collections.ObjectModel
Imports System.Windows.Controls.Primitives
Imports GALNOTIA
Imports GALNOTIA.ApplicationModel
Imports M4View.Client

''' <summary>
''' The client page that the client model's ComponentModel names as ClientControl: the navigation
''' tree of the model's components (and of its voice adapter) on the side, and the control of the
''' selected node beside it. The side bar keeps its width in the user settings.
''' </summary>
Partial Public Class ClientControl
    Inherits M4LibWpf.Components.ComponentControl

    Public Sub New()
        InitializeComponent()
        Dim componentModel = M4App.ClientAppModel.ComponentModel
        AddViews(componentModel, Nothing)

        Dim voiceAdapter = TryCast(componentModel.SelectedVoiceAdapter, IViewComponent)
        If voiceAdapter IsNot Nothing Then
            Dim view As New ComponentView(componentModel.VoiceAdapter.Guid) With {.Header = componentModel.VoiceAdapter.Header}
            LoadComponent(voiceAdapter, view)
            ComponentViews.Add(view)
        End If

        If M4App.UserSettings.SideBarWidth > 0 Then SideBarColumn.Width = New GridLength(M4App.UserSettings.SideBarWidth)
        DataContext = Me
    End Sub

    ''' <summary>The root nodes of the navigation tree.</summary>
    Public ReadOnly Property ComponentViews As New ObservableCollection(Of ComponentView)

    Private _SelectedControl As Object
    Public Property SelectedControl As Object
        Get
            Return _SelectedControl
        End Get
        Set(value As Object)
            _SelectedControl = value
            RaisePropertyChanged("SelectedControl")
        End Set
    End Property

    ''' <summary>
    ''' One node for each definition the user may see, below the node of its parent definition. A
    ''' definition that names a component loads it into its node.
    ''' </summary>
    Private Sub AddViews(node As ComponentNode, parentView As ComponentView)
        For Each definition In node.Definitions
            If Not definition.Permission.HasPermission() Then Continue For
            Dim view As ComponentView
            If parentView Is Nothing Then
                view = New ComponentView(definition.Guid)
                ComponentViews.Add(view)
            Else
                view = New ComponentView(parentView, definition.Guid)
            End If
            view.Header = If(definition.TitleResourceKey <> "", Tools.Resources.GetString(definition.TitleResourceKey), definition.Header)
            Dim component = TryCast(definition.ComponentObject, IViewComponent)
            If component IsNot Nothing Then
                component.ComponentDefinition = definition
                LoadComponent(component, view)
            End If
            AddViews(definition, view)
        Next
    End Sub

    Private Shared Sub LoadComponent(component As IViewComponent, view As ComponentView)
        component.OnLoading(view)
        view.Component = component
    End Sub

    Private Sub OnSelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        Dim view = TryCast(e.NewValue, ComponentView)
        If view IsNot Nothing AndAlso view.Component IsNot Nothing Then
            SelectedControl = view.Component.Control
        Else
            SelectedControl = Nothing
        End If
    End Sub

    Private Sub OnSideBarResized(sender As Object, e As DragCompletedEventArgs)
        M4App.UserSettings.SideBarWidth = SideBarColumn.ActualWidth
    End Sub

    ''' <summary>Asks each loaded component in turn; the first that cancels keeps the page open.</summary>
    Public Overrides Sub OnClosing(ByRef cancel As Boolean)
        For Each view In ComponentViews.Concat(ComponentViews.SelectMany(Function(root) root.GetAllChildItems()))
            If view.Component IsNot Nothing Then view.Component.OnClosing(cancel)
            If cancel Then Exit Sub
        Next
    End Sub

End Class
