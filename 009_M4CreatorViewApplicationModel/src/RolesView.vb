Imports GALNOTIA.ApplicationModel
Imports M4View.Common
Imports M4View.Messaging

''' <summary>
''' Tree node of the model's roles. Items holds only role views, in the order of AppModel.Roles.
''' </summary>
Public Class RolesView
    Inherits AppModelNodeView

    ''' <summary>
    ''' The model goes to the base view and is also kept in AppModel, because OnAddRoleCommand reads
    ''' AppModel to create roles.
    ''' </summary>
    Public Sub New(appModel As AppModel)
        MyBase.New(appModel)
        Me.AppModel = appModel
        For Each role In appModel.Roles
            Items.Add(New RoleView(role))
        Next
        _AddRoleCommand = New CommandView(AddressOf OnAddRoleCommand)
        _AddRoleCommand.Header = "Add Role"
    End Sub

    Public Property AppModel As AppModel

    Public Overrides ReadOnly Property Header As String
        Get
            Return "Roles"
        End Get
    End Property

    Public ReadOnly Property AddRoleCommand As CommandView
    Private Sub OnAddRoleCommand(parameter As Object)
        Try
            ' The role is created in the model first, and its view is appended only when
            ' AddNewRole returns. This keeps Items parallel to AppModel.Roles. Any exception is
            ' shown in a message and does not reach the command source.
            Items.Add(New RoleView(AppModel.Roles.AddNewRole(AppModel)))
        Catch ex As Exception
            MessageView.Show("Exception in RolesView.OnAddRoleCommand:" & vbNewLine & ex.Message, ex)
        End Try
    End Sub

End Class
