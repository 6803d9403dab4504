Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.Tools
Imports M4View.Common
Imports M4View.Messaging

''' <summary>
''' View of the base class <see cref="AppModelItem">AppModelItem</see>.
''' </summary>
Public Class AppModelItemView
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "INotifyPropertyChanged"
    ''' <summary>
    ''' Event on property changed.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Private method raising the property changed event.
    ''' The method fails, when the property propertyName cannot be resolved.
    ''' </summary>
    ''' <param name="propertyName">The name of the property to raise the event for.</param>
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

    ''' <summary>
    ''' Gets or sets the application model item represented by the current view.
    ''' </summary>
    ''' <returns>An instance of <see cref="AppModelItem">AppModelItem</see>.</returns>
    <System.ComponentModel.Browsable(False)>
    Public Property AppModelItem As AppModelItem

    ''' <summary>
    ''' The item must not be Nothing. IsMandatory is read only here to enable and show the Delete
    ''' command, so DeleteAppModelItem checks it again at delete time.
    ''' </summary>
    Public Sub New(appModelItem As AppModelItem)
        If appModelItem Is Nothing Then Throw New ArgumentNullException(NameOf(appModelItem))
        Me.AppModelItem = appModelItem
        '   Setup local properties
        _CopyGuidCommand = New CommandView(AddressOf OnCopyGuidCommand)
        _CopyGuidCommand.Header = "Copy GUID"
        _DeleteCommand = New CommandView(AddressOf OnDeleteCommand)
        _DeleteCommand.Header = "Delete"
        _DeleteCommand.IsEnabled = Not Me.AppModelItem.IsMandatory
        _DeleteCommand.IsVisible = Not Me.AppModelItem.IsMandatory
        '   Setup other view components
        If TypeOf appModelItem Is ComponentDefinition Then SetComponent(DirectCast(appModelItem, ComponentDefinition))
        '   Setup ApplicationModelItem properties
        AddHandler DirectCast(appModelItem, DataObject).PropertyChanged, AddressOf OnItemPropertyChanged
    End Sub

    Private Sub SetComponent(componentDefinition As ComponentDefinition)
        ' With no class defined, nothing is loaded and no events are raised, so HasSettingsControl
        ' stays False.
        If Not componentDefinition.SettingsControl.DefinedClass.IsDefined Then Return
        ' A placeholder, so the log line names something even if reading ClassName fails.
        Dim cName As String = "[none]"
        Try
            Dim dc As ClassData = componentDefinition.SettingsControl.DefinedClass
            Dim cl As New ClassLoader(Of IComponent)
            cName = dc.ClassName
            Dim c As IComponent = cl.GetObject(dc)
            ' A loader that returns Nothing is treated the same as a failed load.
            If c Is Nothing Then
                _SettingsControl = Nothing
                _HasSettingsControl = False
            Else
                _SettingsControl = c
                _HasSettingsControl = True
            End If
        Catch ex As Exception
            ' Load errors are logged and not rethrown, so a bad settings class never prevents the
            ' view from being built.
            LogManager.LogException("Exception loading class """ & cName & """.", ex)
            _SettingsControl = Nothing
            _HasSettingsControl = False
        Finally
            ' Runs on both success and failure, so bindings always see the final state.
            RaisePropertyChanged("SettingsControl")
            RaisePropertyChanged("HasSettingsControl")
        End Try
    End Sub

    Private _HasSettingsControl As Boolean

    Public ReadOnly Property HasSettingsControl As Boolean
        Get
            Return _HasSettingsControl
        End Get
    End Property

    Private _SettingsControl As Object

    Public ReadOnly Property SettingsControl As Object
        Get
            Return _SettingsControl
        End Get
    End Property

    ''' <summary>
    ''' AppModelItemView hat AppModelNode immer in einer Baumstruktur, die als einzige Ursprung hat.
    ''' Das ist das zentrale Framework-Objekt, das AppModel View.
    ''' </summary>
    Public Overridable ReadOnly Property AppModelView As AppModelView
        Get
            ' Nothing until Node is assigned. Node raises no change event, so bindings to this
            ' property are not refreshed by assigning it.
            Return If(Node Is Nothing, Nothing, Node.AppModelView)
        End Get
    End Property

    ''' <summary>
    ''' This method is called, when a the base class <see cref="AppModelItem">AppModelItem</see>
    ''' raised the PropertyChanged event.
    ''' </summary>
    Protected Overridable Sub OnItemPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e Is Nothing Then Throw New ArgumentNullException(NameOf(e))
        '   A general property, when changed, may change other properties of this view.
        Select Case e.PropertyName
            Case "Title"
                RaisePropertyChanged("Header")
        End Select
    End Sub

    ''' <summary>
    ''' Gets the type of the respective AppModelItem control or node.
    ''' </summary>
    Public Overridable ReadOnly Property ItemType As String
        Get
            ' The runtime type, so each subclass reports its own name without overriding.
            Return Me.GetType.Name
        End Get
    End Property

    ''' <summary>
    ''' Gets the text to be presetnted with the respective 
    ''' <see cref="AppModelItem">AppModelItem</see> control or node.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.Category("AppModelItemView")>
    Public Overridable ReadOnly Property Header As String
        Get
            ' Reads through AppModelItem, which DeleteItem sets to Nothing.
            Return AppModelItem.Header
        End Get
    End Property

    <System.ComponentModel.Browsable(False)>
    Public Property ImageKey As String
        Get
            Return _ImageKey
        End Get
        Set(value As String)
            _ImageKey = value
            RaisePropertyChanged("ImageKey")
        End Set
    End Property
    Private _ImageKey As String


    ''' <summary>
    ''' Used to grey-out the object during Cut/Move commanding.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Property IsInactive As Boolean
        Get
            Return _IsCutted
        End Get
        Set(value As Boolean)
            ' Propagates only on an actual change. For a node view, every descendant item takes
            ' the same state, so cutting a node greys out its whole subtree.
            If _IsCutted <> value Then
                _IsCutted = value
                '   If a node is being cut, then also its components must be cut
                If TypeOf Me Is AppModelNodeView Then
                    For Each v In CType(Me, AppModelNodeView).GetAllChildItems
                        v.IsInactive = _IsCutted
                    Next
                End If
                RaisePropertyChanged("IsInactive")
            End If
        End Set
    End Property
    ''' <summary>
    ''' State variable.
    ''' </summary>
    Private _IsCutted As Boolean

    <System.ComponentModel.Browsable(False)>
    Public Property IsSelected As Boolean
        Get
            Return _IsSelected
        End Get
        Set(value As Boolean)
            If _IsSelected = value Then Return
            _IsSelected = value
            RaisePropertyChanged("IsSelected")
        End Set
    End Property
    Private _IsSelected As Boolean

    Public ReadOnly Property CanMove As Boolean
        Get
            Return _CanMove
        End Get
    End Property
    Protected _CanMove As Boolean

    <System.ComponentModel.Browsable(False)>
    Public Property Node As AppModelNodeView
        Get
            Return _Node
        End Get
        Set(value As AppModelNodeView)
            _Node = value
        End Set
    End Property
    Private _Node As AppModelNodeView

    ''' <summary>
    ''' Triggers the the item view when the current AppModelView has been loaded.
    ''' </summary>
    Public Overridable Sub OnAppModelViewLoaded()
    End Sub

    ''' <summary>
    ''' Method for actions when the item was deleted.
    ''' </summary>
    Public Overridable Sub OnDeleted()
    End Sub


    ''' <summary>
    ''' Provides the relevant child items for data binding.
    ''' Overridden methods may create anew or modify the actual collection.
    ''' Defined by this type as nothing.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Overridable ReadOnly Property Items As ObjectModel.ObservableCollection(Of AppModelItemView)
        Get
            ' Nothing tells binding this item has no children. Subclasses override to supply them.
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Is actived when the actual item was move by the drap-and-drop operator.
    ''' </summary>
    Public Overridable Sub OnMoved(oldIndex As Integer, newIndex As Integer)
    End Sub

    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property CopyGuidCommand As CommandView
        Get
            Return _CopyGuidCommand
        End Get
    End Property
    Private _CopyGuidCommand As CommandView
    Private Sub OnCopyGuidCommand(parameter As Object)
        Try
            ' The default Guid format: 32 hex digits in hyphen-separated groups.
            ClipboardView.SetText(AppModelItem.Guid.ToString)
        Catch ex As Exception
            MessageView.Show("Exception in AppModelItemView.OnCopyGuidCommand:" & Environment.NewLine & ex.Message, ex)
        End Try
    End Sub

    <System.ComponentModel.Browsable(False)>
    Public ReadOnly Property DeleteCommand As CommandView
        Get
            Return _DeleteCommand
        End Get
    End Property
    Private _DeleteCommand As CommandView
    Private Sub OnDeleteCommand(parameter As Object)
        Try
            DeleteAppModelItem()
        Catch ex As Exception
            MessageView.Show("Exception in AppModelItemView.OnDeleteCommand:" & Environment.NewLine & ex.Message, ex)
        End Try
    End Sub

    Private Sub DeleteAppModelItem()
        If AppModelItem.IsMandatory Then
            MessageView.Show("Item is mandatory!", MessageSeverity.Info)
            Return
        End If
        ' OnDelete is the confirmation hook, and subclasses may override it. Delete runs only when
        ' it returns True.
        If OnDelete() Then Delete()
    End Sub

    ''' <summary>
    ''' Gets a value, indicating whether the item to delete can be deleted or not.
    ''' When the method is called, if the value is <em>true</em>, the components must return 
    ''' true on this method as well. Finally the item is deleted by the actual node.
    ''' </summary>
    Protected Overridable Function OnDelete() As Boolean
        ' Only an explicit Yes confirms. Closing the dialog any other way keeps the item.
        If MessageView.Show("Delete Item", "Delete " & Header & "?", MessageButtons.YesNo, MessageSeverity.Warning) = MessageResult.Yes Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overridable Sub Delete()
        DeleteItem()
    End Sub

    ''' <summary>
    ''' Order matters. The item reference is cleared first, so every OnDeleted override, on this
    ''' view and on all descendants, sees AppModelItem as Nothing. Removal from the parent node
    ''' comes last and requires Node to be set.
    ''' </summary>
    Protected Sub DeleteItem()
        '   Layer III: delete from app model
        If AppModelItem IsNot Nothing Then RemoveHandler DirectCast(AppModelItem, DataObject).PropertyChanged, AddressOf OnItemPropertyChanged
        AppModelItem = Nothing
        OnDeleted()
        If TypeOf Me Is AppModelNodeView Then
            For Each v In CType(Me, AppModelNodeView).GetAllChildItems
                v.OnDeleted()
            Next
        End If
        '   Layer II: delete from node
        _Node.Items.Remove(Me)
    End Sub

End Class
