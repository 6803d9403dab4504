' Modal window, owned by the main window, that edits a PermissionRolesView. It ends by committing
' or discarding the edits through the view's OK or Cancel.
Option Strict On
Option Explicit On
Option Infer Off

Imports M4View.Messaging
Imports System.Windows

Namespace ApplicationModel.CustomEditors
    
    ''' <summary>
    ''' Interaction logic for PermissionDialog.xaml
    ''' </summary>
    Partial Public Class PermissionDialog
        Inherits Window

        Private view As M4CreatorView.ApplicationModel.PermissionRolesView

        Public Sub New()
            InitializeComponent()
            Me.Owner = Application.Current.MainWindow
        End Sub

        ''' <summary>
        ''' Stores the view and makes it the DataContext before opening modally, so the OK and
        ''' Cancel handlers act on the same view the bindings show.
        ''' </summary>
        Public Sub ShowDialog(view As M4CreatorView.ApplicationModel.PermissionRolesView)
            Me.view = view
            Me.DataContext = Me.view
            MyBase.ShowDialog()
        End Sub

        Private Sub OnOK(sender As Object, e As RoutedEventArgs)
            Me.view.OK()
            Me.Close()
        End Sub

        ''' <summary>
        ''' Cancel is called only through this button. Closing the window any other way calls
        ''' neither OK nor Cancel.
        ''' </summary>
        Private Sub OnCancel(sender As Object, e As RoutedEventArgs)
            Me.view.Cancel()
            Me.Close()
        End Sub
    End Class

End Namespace
