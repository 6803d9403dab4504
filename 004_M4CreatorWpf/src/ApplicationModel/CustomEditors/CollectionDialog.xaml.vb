' Dialog window for editing a collection, owned by the application's main window.
Imports GALNOTIA.ApplicationModel
Imports System.Windows

Namespace ApplicationModel.CustomEditors
Public Class CollectionDialog
    Public Sub New()
        InitializeComponent()
        Me.Owner = Application.Current.MainWindow
    End Sub
End Class
End Namespace
