' Modal WPF dialog for acting on an ID field through an UpdateIDFieldView. ShowDialog stores the
' view and titles two grid columns with the foreign table name and the name of the table that owns
' the field. It then binds the window to itself and blocks. The Update and Create Trigger buttons
' delegate to the view and show any exception in a message window rather than letting it escape.
Imports System.Windows
Imports System.Windows.Input
Imports M4CreatorView.ApplicationModel
Imports M4View.Messaging

Namespace ApplicationModel
    Public Class UpdateIDFieldDialog
        Implements IUpdateIDFieldDialog

        Public Sub New()
            InitializeComponent()
            Me.Owner = Application.Current.MainWindow
        End Sub

        Private Sub OnHeaderMouseDown(sender As Object, e As MouseButtonEventArgs) Handles HeaderBorder.MouseDown

            If e.ChangedButton = MouseButton.Left Then
                Me.DragMove()
            End If
        End Sub

        Public Property View As UpdateIDFieldView Implements IUpdateIDFieldDialog.View

        Public Sub ShowDialog(view As UpdateIDFieldView) Implements IUpdateIDFieldDialog.ShowDialog
            Me.View = view
            ParentColumn.Header = view.IDDataField.ForeignNode.TableName
            ' The cast reaches ParentNode through the DataModelItem type. It throws
            ' InvalidCastException if IDDataField is not a DataModelItem.
            ChildColumn.Header = CType(view.IDDataField, Global.GALNOTIA.ApplicationModel.DataModelItem).ParentNode.TableName
            Me.DataContext = Me
            MyBase.ShowDialog()

        End Sub

        Private Sub OnUpdate(sender As Object, e As RoutedEventArgs)
            Try
                View.UpdateField()
            Catch ex As Exception
                MessageView.Show($"Exception in UpdateIDFieldDialog.OnUpdate: {ex.Message}", ex)
            End Try
        End Sub

        Private Sub OnCreateTrigger(sender As Object, e As RoutedEventArgs)
            Try
                View.CreateTrigger()
            Catch ex As Exception
                MessageView.Show($"Exception in UpdateIDFieldDialog.OnCreateTrigger: {ex.Message}", ex)

            End Try
        End Sub

        Private Sub OnClose(sender As Object, e As RoutedEventArgs)
            Me.Close()
        End Sub
    End Class
End Namespace
