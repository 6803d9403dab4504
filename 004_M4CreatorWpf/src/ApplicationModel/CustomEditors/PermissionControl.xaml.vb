Imports GALNOTIA.ApplicationModel

Namespace ApplicationModel.CustomEditors
''' <summary>
''' Checkbox bound to Role.Header and IsChecked of its DataContext, a PermissionRoleView.
''' </summary>
Public Class PermissionControl
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
End Namespace
