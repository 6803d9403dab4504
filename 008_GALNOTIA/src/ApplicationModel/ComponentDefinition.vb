' Describes one UI component of an application model as an object that can be serialized and also
' shown in a property grid. Each stored property has two parts: a private data-member property
' that returns Nothing for default or empty values, so they are left out of the output, and a
' public browsable property that creates its object on first read. Changes inside the component
' and settings class definitions are re-raised with a "Component." or "SettingsControl." prefix.
' The owning ComponentNode is not serialized and is set only by the node constructor or its
' setter.
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace ApplicationModel
'''<summary>Contains information about an GALNOTIA Application Model UI Component.</summary>
'''<remarks>Applications Model extensions must implement one or more subclasses.</remarks>
<DataContract()>
Public Class ComponentDefinition

    Inherits ComponentNode

    Private _TitleResourceKey As String
    Private _Permission As RootPermission
    Private _ComponentNode As ComponentNode
    Private WithEvents _Component As ClassDefinition
    Private WithEvents _SettingsControl As ClassDefinition
    ''' <summary>
    ''' Layout fields start at None and zero; with EmitDefaultValue False, values equal to the
    ''' type's default are not written when serialized.
    ''' </summary>
    Private _ResizeMode As ResizeMode = ResizeMode.None
    Private _SizeToContent As SizeDimensions = SizeDimensions.None
    Private _InitialHeight As Double
    Private _InitialWidth As Double

    ''' <summary>
    ''' Leaves ComponentNode as Nothing, so IsRootDefinition reports False until a node is assigned.
    ''' </summary>
    Public Sub New()
        'Required for XML Serialization
    End Sub

    ''' <summary>
    ''' Reads componentNode.AppModel before storing the node, so componentNode must not be Nothing.
    ''' </summary>
    Public Sub New(componentNode As ComponentNode)
        MyBase.New(componentNode.AppModel)
        Me.ComponentNode = componentNode
    End Sub

    ''' <summary>Resource key for resource to be used as title in Back Office Client. Leave blank to use Header.</summary>
    <DataMember(EmitDefaultValue:=False)>
    <Browsable(True), Category("ComponentDefinition"), Description("Resource key for resource to be used as title in Back Office Client. Leave blank to use Header.")> Public Property TitleResourceKey() As String
        Get
            Return _TitleResourceKey
        End Get
        Set(ByVal value As String)
            _TitleResourceKey = value
            RaisePropertyChanged("TitleResourceKey")
        End Set
    End Property

    <DataMember(EmitDefaultValue:=False)>
    <Browsable(False)> Private Property PermissionData() As RootPermission
        Get
            ' A permission of type Yes is treated like no permission and is not written, so only
            ' non-Yes permissions are stored; after loading, reading Permission builds a new
            ' RootPermission(Me) when none was stored.
            If _Permission Is Nothing OrElse _Permission.PermissionType = RootPermissionType.Yes Then
                Return Nothing
            Else
                Return _Permission
            End If
        End Get
        Set(ByVal value As RootPermission)
            _Permission = value
            ' Raises the public name "Permission" so bindings to the browsable property refresh.
            RaisePropertyChanged("Permission")
        End Set
    End Property

    <IgnoreDataMember()>
    <Browsable(True), Category("ComponentDefinition"), Description("Permission setting for this component."), Xceed.Wpf.Toolkit.PropertyGrid.Attributes.ExpandableObject()> Public ReadOnly Property Permission() As RootPermission
        Get
            ' Lazy creation means Permission never returns Nothing.
            If _Permission Is Nothing Then
                _Permission = New RootPermission(Me)
            End If
            Return _Permission
        End Get
    End Property

    <IgnoreDataMember()>
    <Browsable(False)> Public ReadOnly Property IsRootDefinition() As Boolean
        Get
            ' Root only when the owning node is a ComponentModel; any other node type, or Nothing,
            ' gives False.
            If TypeOf ComponentNode Is ComponentModel Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    <Browsable(False)>
    <IgnoreDataMember()> Public Property ComponentNode() As ComponentNode
        Get
            Return _ComponentNode
        End Get
        Set(ByVal value As ComponentNode)
            _ComponentNode = value
        End Set
    End Property

#Region " Component "

    <DataMember(EmitDefaultValue:=False)>
    <Browsable(False)> Private Property ComponentData() As ClassDefinition
        Get
            ' An empty class definition is omitted from serialized output, the same way an unset
            ' one is.
            If _Component Is Nothing OrElse _Component.IsEmpty Then
                Return Nothing
            Else
                Return _Component
            End If
        End Get
        Set(ByVal value As ClassDefinition)
            ' Assigning the WithEvents field moves the change-forwarding handler to the new
            ' object; each non-null definition loaded through here gets the IComponent type
            ' requirement again.
            _Component = value
            If value IsNot Nothing Then
                _Component.RequiredTypeData = GetType(IComponent)
            End If
            RaisePropertyChanged("Component")
        End Set
    End Property

    <IgnoreDataMember()>
    <Browsable(True), Category("ComponentDefinition"), Description("ClassDefinition of component. Must implement GALNOTIA.ApplicationModel.IComponent."), Xceed.Wpf.Toolkit.PropertyGrid.Attributes.ExpandableObject()> Public Property Component() As ClassDefinition
        Get
            If _Component Is Nothing Then
                _Component = New ClassDefinition("Component", Me)
                _Component.RequiredTypeData = GetType(IComponent)
            End If
            Return _Component
        End Get
        Set(ByVal value As ClassDefinition)
            ' Stores the value as given without setting RequiredTypeData, unlike ComponentData and
            ' the lazy getter.
            _Component = value
            RaisePropertyChanged("Component")
        End Set
    End Property

    ''' <summary>
    ''' Nested changes are re-raised with a prefix, e.g. a change named P on the component becomes
    ''' "Component.P".
    ''' </summary>
    Private Sub OnComponentPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles _Component.PropertyChanged
        RaisePropertyChanged(sender, "Component." & e.PropertyName)
    End Sub

    <IgnoreDataMember()>
    <Browsable(False)>
    Public ReadOnly Property ComponentObject() As IComponent
        Get
            ' An undefined component yields Nothing without calling GetObject.
            If Not Component.IsDefined Then
                Return Nothing
            End If
            ' The Static local holds the first created object for this instance, so later reads
            ' reuse it even if Component is changed afterwards.
            Static _Object As IComponent
            If _Object Is Nothing Then
                _Object = CType(Component.GetObject(), IComponent)
            End If
            Return _Object
        End Get
    End Property
#End Region

    <DataMember(EmitDefaultValue:=False)>
    <Browsable(False)> Private Property SettingsControlData() As ClassDefinition
        Get
            ' Same omission rule as ComponentData: unset or empty settings definitions are not
            ' written.
            If _SettingsControl Is Nothing OrElse _SettingsControl.IsEmpty Then
                Return Nothing
            Else
                Return _SettingsControl
            End If
        End Get
        Set(ByVal value As ClassDefinition)
            _SettingsControl = value
            If value IsNot Nothing Then
                _SettingsControl.RequiredTypeData = GetType(IComponent)
            End If
            RaisePropertyChanged("SettingsControl")
        End Set
    End Property

    <IgnoreDataMember()>
    <Browsable(True), Category("ComponentDefinition"), Description("ClassDefinition of control used for custom settings for this component. Must implement GALNOTIA.ApplicationModel.IComponent."), Xceed.Wpf.Toolkit.PropertyGrid.Attributes.ExpandableObject()> Public ReadOnly Property SettingsControl() As ClassDefinition
        Get
            ' SettingsControl has no public setter; it is replaced only through
            ' SettingsControlData during deserialization.
            If _SettingsControl Is Nothing Then
                _SettingsControl = New ClassDefinition("SettingsControl", Me)
                _SettingsControl.RequiredTypeData = GetType(IComponent)
            End If
            Return _SettingsControl
        End Get
    End Property

    ''' <summary>
    ''' A change named P on the settings definition becomes "SettingsControl.P".
    ''' </summary>
    Private Sub OnSettingsControlPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles _SettingsControl.PropertyChanged
        RaisePropertyChanged(sender, "SettingsControl." & e.PropertyName)
    End Sub

    ''' <summary>
    ''' This setter and those of the layout properties below store the value without validation or
    ''' range checks and raise a notification under the public name.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)> <Browsable(True), Category("ComponentDefinition"), Description("Rule for resizing component control. Default is None.")> Public Property ResizeMode() As ResizeMode
        Get
            Return _ResizeMode
        End Get
        Set(ByVal value As ResizeMode)
            _ResizeMode = value
            RaisePropertyChanged("ResizeMode")
        End Set
    End Property

    <DataMember(EmitDefaultValue:=False)> <Browsable(True), Category("ComponentDefinition"), Description("Dimensions of component control that will be resized to content. Default is None.")> Public Property SizeToContent() As SizeDimensions
        Get
            Return _SizeToContent
        End Get
        Set(ByVal value As SizeDimensions)
            _SizeToContent = value
            RaisePropertyChanged("SizeToContent")
        End Set
    End Property

    ''' <summary>
    ''' A height of 0, the field default, is not written when serialized.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)> <Browsable(True), Category("ComponentDefinition"), Description("Initial height for component control.")> Public Property InitialHeight() As Double
        Get
            Return _InitialHeight
        End Get
        Set(ByVal value As Double)
            _InitialHeight = value
            RaisePropertyChanged("InitialHeight")
        End Set
    End Property

    <DataMember(EmitDefaultValue:=False)> <Browsable(True), Category("ComponentDefinition"), Description("Initial width for component control.")> Public Property InitialWidth() As Double
        Get
            Return _InitialWidth
        End Get
        Set(ByVal value As Double)
            _InitialWidth = value
            RaisePropertyChanged("InitialWidth")
        End Set
    End Property

End Class

End Namespace
