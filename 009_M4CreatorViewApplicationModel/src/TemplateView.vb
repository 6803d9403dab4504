' View model for a class definition's template. It shows the definition's header and a template
' label, and offers create and delete commands whose visibility follows whether a template exists.
' It subscribes to the definition's PropertyChanged and re-evaluates command visibility when
' Template is reported as changed. Creating first records the defined class's assembly locator in
' the app model's LibraryInfo, keyed by class name, and then asks the definition to build its
' template. Load failures are logged and shown in the label and tooltip. Deleting asks for
' confirmation before clearing the template.
Imports GALNOTIA
Imports GALNOTIA.Exceptions
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.Tools
Imports M4View
Imports M4View.Common

Public Class TemplateView
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary> Handles property change events. </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary> Raises a change notification indicating that a particular property has changed. </summary>
    Protected Overridable Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub

    Public ReadOnly Property ClassDefinition As ClassDefinition

    Public Sub New(classDefinition As ClassDefinition)
        If classDefinition Is Nothing Then Throw New StandardException("ClassDefinition for TemplateView is null.")
        _ClassDefinition = classDefinition
        ' The cast to DataObject gives access to PropertyChanged; a definition that is not a
        ' DataObject fails construction here.
        AddHandler CType(Me.ClassDefinition, GALNOTIA.ApplicationModel.DataObject).PropertyChanged, AddressOf OnClassDefinitionPropertyChanged
        ' Header is copied once here. Only Template notifications are handled later, so a later
        ' header change on the definition is not reflected.
        Me.Header = classDefinition.Header
        If Me.ClassDefinition.Template Is Nothing Then
            Me.TemplateHeader = "[none]"
        Else
            Me.TemplateHeader = classDefinition.Template.ToString
        End If
        ' Both commands must exist before SetClassDefinition runs, because it sets their
        ' visibility directly.
        _CreateInstanceCommand = New M4View.Common.CommandView(AddressOf OnCreateInstanceCommand)
        _DeleteInstanceCommand = New M4View.Common.CommandView(AddressOf OnDeleteInstanceCommand)
        SetClassDefinition()
    End Sub

    Private Sub OnClassDefinitionPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Only a Template notification re-evaluates command visibility. The label and tooltip are
        ' set by the command handlers instead.
        If e.PropertyName = NameOf(Me.ClassDefinition.Template) Then
            SetClassDefinition()
        End If
    End Sub

    Private Sub SetClassDefinition()

        ' Exactly one of the two commands is visible at a time: create when there is no template,
        ' delete otherwise.
        If _ClassDefinition.Template Is Nothing Then
            _CreateInstanceCommand.IsVisible = True
            _DeleteInstanceCommand.IsVisible = False
        Else
            _CreateInstanceCommand.IsVisible = False
            _DeleteInstanceCommand.IsVisible = True
        End If
    End Sub

#Region "Properties"

    Private _Header As String

    Public Property Header As String
        Get
            Return _Header
        End Get
        Set(value As String)
            _Header = value
            RaisePropertyChanged(NameOf(Header))
        End Set
    End Property

    Private _TemplateHeader As String

    Public Property TemplateHeader As String
        Get
            Return _TemplateHeader
        End Get
        Set(value As String)
            _TemplateHeader = value
            RaisePropertyChanged(NameOf(TemplateHeader))
        End Set
    End Property

    Private _ToolTip As String

    Public Property ToolTip As String
        Get
            Return _ToolTip
        End Get
        Set(value As String)
            _ToolTip = value
            RaisePropertyChanged(NameOf(ToolTip))
        End Set
    End Property

#End Region ' Properties

#Region "Commands"

#Region "Create Instance"

    Private _CreateInstanceCommand As CommandView

    Public ReadOnly Property CreateInstanceCommand As CommandView
        Get
            Return _CreateInstanceCommand
        End Get
    End Property

    Private Sub OnCreateInstanceCommand(parameter As Object)
        Try
            CreateInstance()
        Catch ex As Exception
            ' Any exception escaping CreateInstance, including lookups outside the inner Try, is
            ' shown to the user instead of being rethrown.
            M4View.Messaging.MessageView.Show("Exception in ClassDefinitionView.OnCreateInstanceCommand:" & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    Private Sub CreateInstance()
        ' Without a non-empty class name nothing is loaded; the template is cleared and the labels
        ' prompt for a name.
        If _ClassDefinition IsNot Nothing AndAlso _ClassDefinition.DefinedClass IsNot Nothing AndAlso _ClassDefinition.DefinedClass.ClassName <> "" Then

            Dim className = _ClassDefinition.DefinedClass.ClassName
            Dim assemblyLocator = _ClassDefinition.DefinedClass.Library.FileLocator

            If _ClassDefinition.AppModel IsNot Nothing Then
                ' An empty locator removes any stored entry for this class; otherwise the entry is
                ' updated or added, so LibraryInfo keeps one locator per class name. This happens
                ' before loading, so the entry stays even if the load below fails.
                If assemblyLocator = "" Then
                    If _ClassDefinition.AppModel.LibraryInfo.ContainsKey(className) Then _ClassDefinition.AppModel.LibraryInfo.Remove(className)
                Else
                    If _ClassDefinition.AppModel.LibraryInfo.ContainsKey(className) Then
                        _ClassDefinition.AppModel.LibraryInfo(className).AssemblyLocater = assemblyLocator
                    Else
                        _ClassDefinition.AppModel.LibraryInfo.Add(className, New LibraryInfoItem() With {.AssemblyLocater = assemblyLocator})
                    End If
                End If
            End If

            CreateInstance(_ClassDefinition)
        Else
            Me.ClassDefinition.Template = Nothing
            TemplateHeader = "[No class name]"
            ToolTip = "Please specify a class name"
        End If
    End Sub

    Private Sub CreateInstance(definition As ClassDefinition)
        Try
            Dim loader As New ClassLoader(Of Object)()
            ' If SetTemplate throws, the catch clears Template, logs the failure with the class
            ' name and puts the exception message in the tooltip.
            Me.ClassDefinition.SetTemplate()
            ' Template.ToString supplies the label, the same text the constructor uses for an
            ' existing template.
            TemplateHeader = Me.ClassDefinition.Template.ToString
            ToolTip = "Expand node to edit properties"
        Catch ex As Exception
            LogManager.LogException($"Exception loading class ""{definition.DefinedClass.ClassName}"".", ex)
            Me.ClassDefinition.Template = Nothing
            TemplateHeader = "[Exception loading class]"
            ToolTip = ex.Message
        End Try
    End Sub

#End Region ' Create Instance

#Region "Delete Class Instance"

    Private _DeleteInstanceCommand As CommandView

    Public ReadOnly Property DeleteInstanceCommand As CommandView
        Get
            Return _DeleteInstanceCommand
        End Get
    End Property

    Private Sub OnDeleteInstanceCommand(parameter As Object)
        Try
            DeleteInstance()
        Catch ex As Exception
            M4View.Messaging.MessageView.Show("Exception in ClassDefinitionView.DeleteInstance:" & vbCrLf & ex.Message, ex)
        End Try
    End Sub

    Private Sub DeleteInstance()
        ' The template is cleared only on an explicit Yes. No is the default result, and any other
        ' result keeps it.
        If M4View.Messaging.MessageView.Show(New M4View.Messaging.MessageData() With {
                    .Title = "Delete Template",
                    .Message = "Delete Template with all template settings?",
                    .Severity = M4View.Messaging.MessageSeverity.Warning,
                    .Buttons = M4View.Messaging.MessageButtons.YesNo,
                    .DefaultResult = M4View.Messaging.MessageResult.No}
                ) = M4View.Messaging.MessageResult.Yes Then
            Me.ClassDefinition.Template = Nothing
            Me.TemplateHeader = "[none]"
            Me.ToolTip = "Select Create to get your template"
        End If
    End Sub

#End Region ' Delete Class Instance

#End Region ' Commands

End Class
