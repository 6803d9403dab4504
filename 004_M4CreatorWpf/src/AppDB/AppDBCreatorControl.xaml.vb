' Hosts the database-creator page. The constructor binds each dialog view used by the creator's
' view layer to its WPF dialog class. It then wraps itself in an AppDBCreatorView and makes that
' the DataContext, and tree selection changes are forwarded to that view.
Imports GALNOTIA
Imports M4LibWpf.Components
Imports M4CreatorView.AppDB
Imports M4CreatorWpf.ApplicationModel

Namespace AppDB
    Public Class AppDBCreatorControl
        Inherits ComponentControl

        Private view As AppDBCreatorView

        Public Sub New()
            ' Dieser Aufruf ist für den Designer erforderlich.
            InitializeComponent()
            ' ImplementationType is set through the type name, so each assignment is shared
            ' process-wide rather than held per control instance.
            M4CreatorView.ApplicationModel.DBCreationOptionsView.ImplementationType = GetType(ApplicationModel.DBCreationOptionsDialog)
            M4CreatorView.ApplicationModel.DBReportView.ImplementationType = GetType(ApplicationModel.DBReportDialog)
            M4CreatorView.ApplicationModel.DeleteDBObjectDialogView.ImplementationType = GetType(ApplicationModel.DeleteTableDialog)
            M4CreatorView.ApplicationModel.UpdateIDFieldView.ImplementationType = GetType(ApplicationModel.UpdateIDFieldDialog)
            M4CreatorView.Common.SelectAppModelItemView.ImplementationType = GetType(Common.SelectAppModelItemDialog)
            view = New AppDBCreatorView(Me)
            Me.DataContext = view
        End Sub

        Private Sub OnTreeViewItemChanged(sender As Object, e As Windows.RoutedPropertyChangedEventArgs(Of Object))
            view.SelectedItemView = e.NewValue
        End Sub

    End Class
End Namespace
