' Base UserControl for view components that the application model hosts. It keeps back references
' to the AppModel, the ComponentDefinition and the ComponentView, and raises PropertyChanged on
' every assignment so bindings to them refresh. MenuItems is created lazily and then kept as one
' collection. OnLoading and OnClosing are empty hooks for derived controls to override.
' OnNavigateRequest lets hyperlinks in derived XAML open their target through the shell.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Navigation
Imports GALNOTIA.ApplicationModel
Imports M4View.Client

Namespace Components

    ''' <summary>
    ''' Base class for components
    ''' </summary>
    Public Class ComponentControl
        Inherits System.Windows.Controls.UserControl
        Implements IViewComponent

#Region "Fields"

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Protected Overridable Sub RaisePropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        ''' <summary>
        ''' Starts a process for the link's absolute URI, so the shell opens it with the registered
        ''' handler; a null argument throws before anything starts.
        ''' </summary>
        Protected Sub OnNavigateRequest(ByVal sender As Object, ByVal e As System.Windows.Navigation.RequestNavigateEventArgs)
            If e Is Nothing Then Throw New ArgumentNullException("e")
            Dim psi As ProcessStartInfo = New ProcessStartInfo(e.Uri.AbsoluteUri)
            Process.Start(psi)
            ' Marking the event handled stops the hyperlink from also attempting in-frame
            ' navigation.
            e.Handled = True
        End Sub

#End Region

#Region "Properties"

        Private _AppModel As AppModel
        ''' <summary>
        ''' Back reference to AppModel
        ''' </summary>
        Public Property AppModel As AppModel Implements IViewComponent.AppModel
            Get
                Return _AppModel
            End Get
            Set(value As AppModel)
                _AppModel = value

                ' Raised on every assignment, even when the value is unchanged.
                RaisePropertyChanged("AppModel")

            End Set
        End Property

        Private _ComponentDefinition As ComponentDefinition
        ''' <summary>
        ''' Back reference to ComponentDefinition
        ''' </summary>
        Public Property ComponentDefinition As ComponentDefinition Implements IViewComponent.ComponentDefinition
            Get
                Return _ComponentDefinition
            End Get
            Set(value As ComponentDefinition)
                _ComponentDefinition = value

                RaisePropertyChanged("ComponentDefinition")

            End Set
        End Property

        Private _ComponentView As ComponentView
        ''' <summary>
        ''' The instance of ComponentView
        ''' </summary>
        Public Property ComponentView As ComponentView Implements IViewComponent.ComponentView
            Get
                Return _ComponentView
            End Get
            Set(value As ComponentView)
                _ComponentView = value

                RaisePropertyChanged("ComponentView")

            End Set
        End Property

        ''' <summary>
        ''' Returns this
        ''' </summary>
        Public Overridable ReadOnly Property Control As Object Implements IViewComponent.Control
            Get
                Return Me
            End Get
        End Property

        Private _MenuItems As ObservableCollection(Of MenuData)
        ''' <summary>
        ''' Returns the collection of menu items for this component
        ''' </summary>
        Public ReadOnly Property MenuItems As ObservableCollection(Of MenuData) Implements IViewComponent.MenuItems
            Get
                ' Created on first read so that every caller and binding shares one collection
                ' instance.
                If _MenuItems Is Nothing Then
                    _MenuItems = New ObservableCollection(Of MenuData)
                End If
                Return _MenuItems
            End Get
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' Overrides can set cancel to True to stop the close; the base leaves it unchanged.
        ''' </summary>
        Public Overridable Sub OnClosing(ByRef cancel As Boolean) Implements IViewComponent.OnClosing

        End Sub

        ''' <summary>
        ''' No-op in the base; derived components receive the hosting view here.
        ''' </summary>
        Public Overridable Sub OnLoading(view As ComponentView) Implements IViewComponent.OnLoading

        End Sub

#End Region

    End Class

End Namespace
