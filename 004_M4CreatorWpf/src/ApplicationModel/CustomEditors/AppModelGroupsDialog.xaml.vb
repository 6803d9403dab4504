' Modal window that shows the AppModelGroups view it receives as DataContext and closes on
' request.
Option Strict On
Option Explicit On
Option Infer Off

Imports M4View.Messaging
Imports System.Windows

Namespace ApplicationModel.CustomEditors
    
    ''' <summary>
    ''' Interaction logic for AppModelGroupsDialog.xaml
    ''' </summary>
    Public Partial Class AppModelGroupsDialog
        Inherits Window

        Private Sub OnClose(sender As Object, e As RoutedEventArgs)
            Me.Close()
        End Sub

        Public Sub New()
            InitializeComponent()
            ' Owned by the main window, so it stays above that window and closes with it.
            Me.Owner = Application.Current.MainWindow
        End Sub
    End Class

End Namespace
