' Holds a component model's default permission and three pluggable type definitions: a client
' control, a voice adapter and a start page. Each definition follows the same pattern: a private
' serialized "Data" property that writes nothing when the definition is empty, a public read-only
' property that creates the definition on first access, and a WithEvents handler that turns the
' definition's own changes into a change notification on this model. The client control and voice
' adapter definitions also back lazily created instances. Those instances are built through
' GetObject the first time they are read while the definition is defined, and are reused after
' that.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports GALNOTIA.ConversationAdapter
Imports Xceed.Wpf.Toolkit

Namespace ApplicationModel

    <DataContract()>
    Public Class ComponentModel
        Inherits ComponentNode

        ''' <summary>
        ''' Backing field for Permission; the Browsable description says it applies when no other
        ''' permission is found.
        ''' </summary>
        Private _Permission As Boolean

        <DataMember()>
        <Browsable(True), Category("ComponentModel"), Description("Default permission. Applies, if no other permissions are found.")>
        Public Property Permission As Boolean
            Get
                Return Me._Permission
            End Get
            Set(value As Boolean)
                Me._Permission = value
                RaisePropertyChanged("Permission")
            End Set
        End Property


#Region "ClientControl"

        ''' <summary>
        ''' WithEvents field: assigning it, whether from the lazy getter or from deserialization,
        ''' attaches OnClientControlPropertyChanged to the new instance and detaches it from the old
        ''' one.
        ''' </summary>
        Private WithEvents _ClientControl As ClassDefinition

        ''' <summary>
        ''' Serialization view of the client control: with EmitDefaultValue:=False, returning
        ''' Nothing for a missing or empty definition keeps it out of the serialized data.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False)>
        <Browsable(False)>
        Private Property ClientControlData As ClassDefinition
            Get
                If Me._ClientControl Is Nothing OrElse Me._ClientControl.IsEmpty Then
                    Return Nothing
                Else
                    Return Me._ClientControl
                End If
            End Get
            Set(value As ClassDefinition)
                ' Writing the WithEvents field wires the change handler, and RequiredTypeData is
                ' set again so a loaded definition is restricted to IComponent just like one made
                ' by the ClientControl getter.
                Me._ClientControl = value
                If value IsNot Nothing Then
                    Me._ClientControl.RequiredTypeData = GetType(IComponent)
                End If
                RaisePropertyChanged("ClientControl")
            End Set
        End Property

        ''' <summary>
        ''' Never returns Nothing: the first read creates a definition titled "ClientControl" owned
        ''' by this model, so callers can edit it in the property grid without a null check.
        ''' </summary>
        <IgnoreDataMember>
        <Browsable(True), Category("ComponentModel"), Description("ClassDefinition of client control for this component model. The client control is the container control for component controls. Must implement GALNOTIA.ApplicationModel.IComponent."),
            PropertyGrid.Attributes.ExpandableObject>
        Public ReadOnly Property ClientControl As ClassDefinition
            Get
                If Me._ClientControl Is Nothing Then
                    Me._ClientControl = New ClassDefinition("ClientControl", Me)
                    Me._ClientControl.RequiredTypeData = GetType(IComponent)
                End If
                Return Me._ClientControl
            End Get
        End Property


        ''' <summary>
        ''' Any property change inside the definition is reported as a change of ClientControl as a
        ''' whole.
        ''' </summary>
        Private Sub OnClientControlPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _ClientControl.PropertyChanged
            RaisePropertyChanged("ClientControl")
        End Sub


        ''' <summary>
        ''' Returns Nothing while the definition is not defined; otherwise it builds the object once
        ''' through GetObject and returns that same instance on later reads.
        ''' </summary>
        <IgnoreDataMember>
        <Browsable(False)>
        Public ReadOnly Property ClientComponentObject As IComponent
            Get
                If Me.ClientControl.IsDefined = False Then
                    Return Nothing
                Else
                    If Me._ClientComponentObject Is Nothing Then
                        Me._ClientComponentObject = Me.ClientControl.GetObject
                    End If
                    Return Me._ClientComponentObject
                End If
            End Get
        End Property


        ''' <summary>
        ''' Cache for ClientComponentObject; it is filled on first access and is not reset anywhere
        ''' in this class.
        ''' </summary>
        Private _ClientComponentObject As IComponent

#End Region


#Region "VoiceAdapter"

        ''' <summary>
        ''' WithEvents field for the voice adapter definition; assigning it rewires
        ''' OnVoiceAdapterPropertyChanged.
        ''' </summary>
        Private WithEvents _VoiceAdapter As ClassDefinition

        ''' <summary>
        ''' Same serialization scheme as ClientControlData: an empty definition is returned as
        ''' Nothing so it is not written.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False)>
        <Browsable(False)>
        Private Property VoiceAdapterData As ClassDefinition
            Get
                If Me._VoiceAdapter Is Nothing OrElse Me._VoiceAdapter.IsEmpty Then
                    Return Nothing
                Else
                    Return Me._VoiceAdapter
                End If
            End Get
            Set(value As ClassDefinition)
                ' The setter re-applies the IVoiceAdapter requirement to a deserialized definition
                ' and reports the change under the public name VoiceAdapter.
                Me._VoiceAdapter = value
                If value IsNot Nothing Then
                    Me._VoiceAdapter.RequiredTypeData = GetType(IVoiceAdapter)
                End If
                RaisePropertyChanged("VoiceAdapter")
            End Set
        End Property

        ''' <summary>
        ''' Created on first read with IVoiceAdapter as its required type, so it is never Nothing
        ''' for callers.
        ''' </summary>
        <IgnoreDataMember>
        <Browsable(True), Category("ComponentModel"), Description("ClassDefinition of voice adapter for this component model. Must implement GALNOTIA.ConversationAdapter.IVoiceAdapter."),
            PropertyGrid.Attributes.ExpandableObject>
        Public ReadOnly Property VoiceAdapter As ClassDefinition
            Get
                If Me._VoiceAdapter Is Nothing Then
                    Me._VoiceAdapter = New ClassDefinition("VoiceAdapter", Me)
                    Me._VoiceAdapter.RequiredTypeData = GetType(IVoiceAdapter)
                End If
                Return Me._VoiceAdapter
            End Get
        End Property

        Private Sub OnVoiceAdapterPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _VoiceAdapter.PropertyChanged
            RaisePropertyChanged("VoiceAdapter")
        End Sub

        ''' <summary>
        ''' Returns Nothing until the voice adapter definition is defined, then creates the adapter
        ''' once and caches it in _SelectedVoiceAdapter.
        ''' </summary>
        <IgnoreDataMember>
        <Browsable(False)>
        Public ReadOnly Property SelectedVoiceAdapter As IVoiceAdapter
            Get
                If Me.VoiceAdapter.IsDefined = False Then
                    Return Nothing
                Else
                    If Me._SelectedVoiceAdapter Is Nothing Then
                        Me._SelectedVoiceAdapter = Me.VoiceAdapter.GetObject
                    End If
                    Return Me._SelectedVoiceAdapter
                End If
            End Get
        End Property


        Private _SelectedVoiceAdapter As IVoiceAdapter

#End Region


#Region "StartPage"

        ''' <summary>
        ''' WithEvents field for the start page definition; assigning it rewires
        ''' OnStartPagePropertyChanged.
        ''' </summary>
        Private WithEvents _StartPage As ClassDefinition

        ''' <summary>
        ''' Written only when a non-empty start page definition exists; loading it restores the
        ''' IComponent requirement through the setter.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False)>
        <Browsable(False)>
        Private Property StartPageData As ClassDefinition
            Get
                If Me._StartPage Is Nothing OrElse Me._StartPage.IsEmpty Then
                    Return Nothing
                Else
                    Return Me._StartPage
                End If
            End Get
            Set(value As ClassDefinition)
                Me._StartPage = value
                If value IsNot Nothing Then
                    Me._StartPage.RequiredTypeData = GetType(IComponent)
                End If
                RaisePropertyChanged("StartPage")
            End Set
        End Property

        ''' <summary>
        ''' Created on demand with IComponent as its required type; no object instance is cached for
        ''' the start page in this class.
        ''' </summary>
        <IgnoreDataMember>
        <Browsable(True), Category("ComponentModel"), Description("ClassDefinition of start page for this component model. Must implement GALNOTIA.ApplicationModel.IComponent."),
            PropertyGrid.Attributes.ExpandableObject>
        Public ReadOnly Property StartPage As ClassDefinition
            Get
                If Me._StartPage Is Nothing Then
                    Me._StartPage = New ClassDefinition("StartPage", Me)
                    Me._StartPage.RequiredTypeData = GetType(IComponent)
                End If
                Return Me._StartPage
            End Get
        End Property

        ''' <summary>
        ''' Unlike the other two handlers, this one passes the original sender and qualifies the
        ''' name, so a change of Name on the definition is raised as "StartPage.Name".
        ''' </summary>
        Private Sub OnStartPagePropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _StartPage.PropertyChanged
            RaisePropertyChanged(sender, "StartPage." & e.PropertyName)
        End Sub

#End Region


        ''' <summary>
        ''' This constructor leaves Title unset; only the AppModel overload gives the node its
        ''' "Components" title.
        ''' </summary>
        Sub New()
            MyBase.New()
        End Sub

        Sub New(appmodel As AppModel)
            MyBase.New(appmodel)
            Me.Title = "Components"
        End Sub

    End Class

End Namespace
