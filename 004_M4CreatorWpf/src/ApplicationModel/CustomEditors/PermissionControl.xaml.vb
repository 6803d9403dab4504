Imports GALNOTIA.ApplicationModel

Namespace ApplicationModel.CustomEditors
''' <summary>
''' Checkbox bound to Item.Caption and Item.Checked of its DataContext.
''' </summary>
Public Class PermissionControl
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
End Namespace
