Imports M4CreatorView.ApplicationModel
Imports GALNOTIA.ApplicationModel

Namespace Global.M4CreatorView.AppDB
''' <summary>
''' Adds the "Database" menu commands to a component and holds the data model view, whose nodes get
''' their stored database status back on first access.
''' </summary>
Public Class AppDBCreatorView
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "INotifyPropertyChanged Members"
    ''' <summary>
    ''' Property changed event.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raise the property changed event.
    ''' </summary>
    ''' <param name="propertyName">Name of the property (use nameof).</param>
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

    ''' <summary>
    ''' Create menu commands
    ''' </summary>
    ''' <param name="component">Component</param>
    Public Sub New(ByVal component As IComponent)

        Dim menu As New MenuData

        ' Checked before any menu is built, so a null component leaves nothing half-registered.
        If component Is Nothing Then
            Throw New ArgumentNullException(NameOf(component))
        End If

        ' Add create command
        menu = New MenuData
        ' Each MenuData is one menu path: a "Database" title item followed by the command item.
        ' Both commands repeat the same parent title so they appear under one "Database" entry.
        Dim itemData As New MenuItemData With {.Title = "Database"}
        menu.Add(itemData)
        itemData = New MenuItemData With {.Title = "Create tables and columns...", .IsCommandItem = True}
        AddHandler itemData.Command, AddressOf OnCreateCommand
        menu.Add(itemData)
        component.MenuItems.Add(menu)

        ' Add verify command
        menu = New MenuData
        itemData = New MenuItemData With {.Title = "Database"}
        menu.Add(itemData)
        itemData = New MenuItemData With {.Title = "Verify tables and columns...", .IsCommandItem = True}
        AddHandler itemData.Command, AddressOf OnVerifyCommand
        menu.Add(itemData)
        component.MenuItems.Add(menu)
    End Sub

    ''' <summary>
    ''' Verify database objects.
    ''' </summary>
    ''' <param name="parameter">Optional command parameter</param>
    Private Sub OnVerifyCommand(ByVal parameter As Object)
        Try
            ' The first access to AppDataModelView builds the view and syncs stored status, so
            ' failures there are also caught and shown here.
            AppDataModelView.VerifyDBObjects()
        Catch ex As Exception
            M4View.Messaging.MessageView.Show("Exception in AppDBCreatorView.OnVerifyCommand:" & vbNewLine & ex.Message, ex)
        End Try
    End Sub


    ''' <summary>
    ''' Create database objects.
    ''' </summary>
    ''' <param name="parameter">Optional command parameter</param>
    Private Sub OnCreateCommand(ByVal parameter As Object)
        Try
            AppDataModelView.CreateDBObjects()
        Catch ex As Exception
            M4View.Messaging.MessageView.Show("Exception in AppDBCreatorView.OnCreateCommand:" & vbNewLine & ex.Message, ex)
        End Try
    End Sub


    ''' <summary>
    ''' Currently selected item or nothing selected
    ''' </summary>
    Public Property SelectedItemView() As ApplicationModel.AppModelItemView
        Get
            Return _SelectedItemView
        End Get
        Set(ByVal value As ApplicationModel.AppModelItemView)
            _SelectedItemView = value
            ' The literal name must match the property name, or bindings will not refresh.
            RaisePropertyChanged("SelectedItemView")
        End Set
    End Property
    Private _SelectedItemView As ApplicationModel.AppModelItemView

    ''' <summary>
    ''' Data model associated with this application
    ''' </summary>
    Public ReadOnly Property AppDataModelView As ApplicationModel.DataModelView
        Get
            ' Built once. Stored status is read only on this first access, so later changes to
            ' UserSettings.AppDBStatus are not applied to an existing view.
            If _AppDataModelView Is Nothing Then

                _AppDataModelView = New ApplicationModel.DataModelView(GALNOTIA.M4App.AppModelDataNode.AppDataModel)

                ' Init local status
                For Each DataRootNodeView As ApplicationModel.DataRootNodeView In _AppDataModelView.DataRootNodeViews
                    InitStatus(DataRootNodeView.DataRootNode)
                Next
            End If
            Return _AppDataModelView
        End Get
    End Property

    ''' <summary>
    ''' Restores the stored status of the node, its fields and its child nodes.
    ''' </summary>
    Private Sub InitStatus(DataNode As GALNOTIA.ApplicationModel.DataNode)
        ' Nodes and fields share one status dictionary keyed by Guid. A known
        ' Guid restores both main and history status. An unknown one gets a new pair
        ' built from the node, so the next run finds it.
        If GALNOTIA.M4App.UserSettings.AppDBStatus.ContainsKey(DataNode.Guid) Then
            DataNode.StatusMain = GALNOTIA.M4App.UserSettings.AppDBStatus.Item(DataNode.Guid).DBStatusMain
            DataNode.StatusHistory = GALNOTIA.M4App.UserSettings.AppDBStatus.Item(DataNode.Guid).DBStatusHistory
        Else
            GALNOTIA.M4App.UserSettings.AppDBStatus.Add(DataNode.Guid, New GALNOTIA.ApplicationModel.DBStatusPair(DataNode))
        End If

        ' ContainsKey runs before Add, so a field Guid seen twice in this pass is
        ' restored instead of throwing a duplicate-key exception.
        For Each DataField As GALNOTIA.ApplicationModel.DataField In DataNode.AllFields
            If GALNOTIA.M4App.UserSettings.AppDBStatus.ContainsKey(DataField.Guid) Then
                DataField.StatusMain = GALNOTIA.M4App.UserSettings.AppDBStatus.Item(DataField.Guid).DBStatusMain
                DataField.StatusHistory = GALNOTIA.M4App.UserSettings.AppDBStatus.Item(DataField.Guid).DBStatusHistory
            Else
                GALNOTIA.M4App.UserSettings.AppDBStatus.Add(DataField.Guid, New GALNOTIA.ApplicationModel.DBStatusPair(DataField))
            End If
        Next
        For Each ChildNode As GALNOTIA.ApplicationModel.DataNode In DataNode.ChildNodes
            InitStatus(ChildNode)
        Next
    End Sub
    Private _AppDataModelView As ApplicationModel.DataModelView
End Class
End Namespace
