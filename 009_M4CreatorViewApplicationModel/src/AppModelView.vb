' Root of the application-model view tree. It reports itself as its own AppModelView and stores
' the model passed to its constructor. It then builds six section views, each fed from a part of
' the model, and adds them as children in a fixed order. Because the root resolves an AppModelView
' at once, each child added through Items is loaded immediately by the node's collection-change
' handling.
Imports GALNOTIA
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.Exceptions

Public Class AppModelView
    Inherits AppModelNodeView

    ''' <summary>
    ''' Returning Me makes the root pass the AppModelView check in AppModelNodeView's collection
    ''' handler, so children added here are loaded at once.
    ''' </summary>
    Public Overrides ReadOnly Property AppModelView As AppModelView
        Get
            Return Me
        End Get
    End Property

#Region "AppModel"

    ''' <summary> The application model. </summary>
    Private _AppModel As AppModel

    ''' <summary> The application model. </summary>
    Public Property AppModel As AppModel
        Get
            Return _AppModel
        End Get
        Set(value As GALNOTIA.ApplicationModel.AppModel)
            _AppModel = value
            RaisePropertyChanged(NameOf(AppModel))
        End Set
    End Property

#End Region ' AppModel

#Region "ViewItems"

    Public Property RolesView As RolesView

    Public Property DataModelView As DataModelView

    Public Property SelectionModelView As SelectionModelView

    Public Property AccessModelView As AccessModelView

    Public Property NewsGroupsView As NewsGroupsView

    Public Property ComponentModelView As ComponentModelView

#End Region ' ViewItems

    ''' <summary>
    ''' Initialises a new instance of <see cref="AppModelView"/>.
    ''' </summary>
    ''' <param name="appModel">The Application Model.</param>        
    Public Sub New(appModel As AppModel)
        MyBase.New(appModel)
        ' The check comes after the base constructor call because VB requires MyBase.New to be the
        ' first statement.
        If appModel Is Nothing Then Throw New ArgumentNullException(NameOf(appModel))

        Me.AppModel = appModel

        ' The model must be set first, since AddDefaultItems reads its sub-models. Each view is
        ' stored in its property before it is added to Items.
        AddDefaultItems(appModel)
    End Sub
    
    ''' <summary>
    ''' Add the standard items.
    ''' </summary>
    ''' <param name="appModel">The Application Model.</param>        
    Private Sub AddDefaultItems(appModel As AppModel)
        ' The order of the Items.Add calls sets the child order: roles, data model, selection
        ' model, access model, news groups, component model. RolesView receives the whole model;
        ' the other views receive only their own part.
        Me.RolesView = New RolesView(appModel)
        Items.Add(Me.RolesView)

        Me.DataModelView = New DataModelView(appModel.DataModel)
        Items.Add(Me.DataModelView)

        Me.SelectionModelView = New SelectionModelView(appModel.SelectionModel)
        Items.Add(Me.SelectionModelView)

        Me.AccessModelView = New AccessModelView(appModel.AccessModel)
        Items.Add(Me.AccessModelView)

        Me.NewsGroupsView = New NewsGroupsView(appModel.NewsGroups)
        Items.Add(Me.NewsGroupsView)

        Me.ComponentModelView = New ComponentModelView(appModel.ComponentModel)
        Items.Add(Me.ComponentModelView)
    End Sub

End Class
