' Gives views a single shared instance of MessageView, BindingView and MainControlsView, each
' created on its first read and reused after that. It also exposes read-only application facts
' taken from GALNOTIA.M4App on every read. CustomComponentsList walks the client model's component
' definition tree depth-first and returns one description/value row per definition, which
' HasCustomComponents and CustomComponents both build on.
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.Types

Namespace Common
  Public Class SharedView

#Region "Creation"
    ''' <summary>
    ''' These fields stay Nothing until their property is first read.
    ''' </summary>
    Private Shared _MessageView As M4View.Messaging.MessageView
    Private Shared _BindingView As BindingView
    Private Shared _MainControlsView As M4View.Main.MainControlsView

#End Region

#Region "Properties"
    Public Shared ReadOnly Property MessageView() As M4View.Messaging.MessageView
      Get
        If _MessageView Is Nothing Then
          _MessageView = New M4View.Messaging.MessageView()
        End If
        Return (_MessageView)
      End Get
    End Property

    Public Shared ReadOnly Property BindingView() As BindingView
      Get
        ' BindingView subscribes to M4App events in its constructor, so reusing one instance keeps
        ' a single subscription and a single selected definition for all views.
        If _BindingView Is Nothing Then
          _BindingView = New BindingView()
        End If
        Return (_BindingView)
      End Get
    End Property
    Public Shared ReadOnly Property MainControlsView() As M4View.Main.MainControlsView
      Get
        If _MainControlsView Is Nothing Then
          _MainControlsView = New M4View.Main.MainControlsView
        End If
        Return (_MainControlsView)
      End Get
    End Property

    Public Shared ReadOnly Property AppName As String
      Get
        Return (GALNOTIA.M4App.AppProperties.AppName)
      End Get
    End Property

    Public Shared ReadOnly Property AppNameAndVersion As String
      Get
        ' For example, an AppName of Foo and a Version of 2.1 give "Foo - 2.1".
        Return AppName + " - " + Version
      End Get
    End Property

    Public Shared ReadOnly Property M4AppType As M4AppType
      Get
        Return (GALNOTIA.M4App.AppSettings.M4AppType)
      End Get
    End Property

    Public Shared ReadOnly Property IsM4AppTypeBackOffice As Boolean
      Get
        If GALNOTIA.M4App.AppSettings.M4AppType = M4AppType.BackOffice Then
          Return (True)
        Else
          Return (False)
        End If
      End Get
    End Property

    Public Shared ReadOnly Property IsM4AppTypeCreator As Boolean
      Get
        If GALNOTIA.M4App.AppSettings.M4AppType = M4AppType.Creator Then
          Return (True)
        Else
          Return (False)
        End If
      End Get
    End Property

    Public Shared ReadOnly Property UserFullName As String
      Get
        Return (GALNOTIA.M4App.UserFullName)
      End Get
    End Property

    Public Shared ReadOnly Property Version As String
      Get
        Return (GALNOTIA.M4App.AppProperties.Version)
      End Get
    End Property

    Public Shared ReadOnly Property HasCustomComponents As Boolean
      Get
        ' Builds the entire list only to test whether it is empty, so the tree walk runs on every
        ' read.
        If CustomComponentsList.Count = 0 Then
          Return (False)
        Else
          Return (True)
        End If
      End Get
    End Property

    Public Shared ReadOnly Property CustomComponentsList As List(Of DescriptionValueType)
      Get
        Dim ret As New List(Of DescriptionValueType)
        ' Without a client model the list is empty, and HasCustomComponents is then False.
        If GALNOTIA.M4App.ClientAppModel IsNot Nothing Then
          For Each definition As ComponentDefinition In GALNOTIA.M4App.ClientAppModel.ComponentModel.Definitions
            AddCustomComponentInfo(definition, ret)
          Next
        End If
        Return (ret)
      End Get
    End Property

    ''' <summary>
    ''' Pre-order recursion adds each parent row before its children. For A with children B and C,
    ''' where B has a child D, the rows come out as A, B, D, C.
    ''' </summary>
    Private Shared Sub AddCustomComponentInfo(ByVal definition As ComponentDefinition, ByVal infos As List(Of DescriptionValueType))
      infos.Add(New DescriptionValueType With {.Description = definition.Header,
                                               .Value = definition.Component.DefinedClass.ClassName})
      For Each subDefinition As ComponentDefinition In definition.Definitions
        AddCustomComponentInfo(subDefinition, infos)
      Next
    End Sub

    Public Shared ReadOnly Property CustomComponents As String
      Get
        ' Uses the same Description: ValueString line format and CRLF joining as
        ' BindingView.AppInfo.
        Dim infos As New List(Of String)
        For Each info In CustomComponentsList
          infos.Add(info.Description & ": " & info.ValueString)
        Next
        Return (String.Join(vbCrLf, infos))
      End Get
    End Property

#End Region

  End Class
End Namespace
