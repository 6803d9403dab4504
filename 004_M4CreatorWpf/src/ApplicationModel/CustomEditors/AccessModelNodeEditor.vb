' Property-grid editor for choosing the access model node of an EmployComponent. When the grid
' hands it a PropertyItem for such a component, it caches the component and its access model and
' binds a node editor view. Clicking then lists that model's nodes in the selection dialog and
' writes the chosen node back to the component. Errors in either step replace the panel's content
' with an exception view and are logged.
Imports System.Windows
Imports System.Windows.Controls
Imports Xceed.Wpf.Toolkit
Imports M4CreatorView.ApplicationModel
Imports M4CreatorView.Common
Imports M4View.Client
Imports M4View.Messaging
Namespace ApplicationModel.CustomEditors
    Public Class AccessModelNodeEditor
        Inherits UserControl

        Dim component As EmployComponent
        Dim view As AccessModelNodeEditorView
        Dim accessModel As GALNOTIA.ApplicationModel.AccessModel

        Private Sub OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
            Try
                ' DataContext values of any other shape leave the cached fields and the panel
                ' unchanged.
                If TypeOf DataContext Is PropertyGrid.PropertyItem Then
                    Dim propertyItem As PropertyGrid.PropertyItem = CType(DataContext, PropertyGrid.PropertyItem)
                    If TypeOf propertyItem.Instance Is EmployComponent Then
                        component = CType(propertyItem.Instance, EmployComponent)
                        accessModel = component.AppModel.AccessModel
                        view = New AccessModelNodeEditorView(component)
                        MainPanel.DataContext = view
                    End If
                End If
            Catch ex As Exception
                HandleException(ex)
            End Try
        End Sub

        Private Sub OnClick(sender As Object, e As RoutedEventArgs)
            Try
                Dim nodeListView As New AccessModelView(accessModel)
                ' Relies on accessModel and component having been set by OnDataContextChanged. The
                ' dialog is limited to AccessModelNode items.
                Dim item As GALNOTIA.ApplicationModel.AppModelItem = SelectAppModelItemView.ShowDialog(GetType(GALNOTIA.ApplicationModel.AccessModelNode), nodeListView.Items)
                ' A cancelled dialog or an item of another type fails this check and leaves the
                ' component unchanged.
                If TypeOf item Is GALNOTIA.ApplicationModel.AccessModelNode Then
                    Dim AccessModelNode As GALNOTIA.ApplicationModel.AccessModelNode = CType(item, GALNOTIA.ApplicationModel.AccessModelNode)
                    component.AccessModelNode = AccessModelNode
                End If
            Catch ex As Exception
                HandleException(ex)
            End Try
        End Sub

        Private Sub HandleException(ex As Exception)
            ' Chr(13) + Chr(10) puts a CR-LF line break between the fixed prefix and the original
            ' message. The original exception is kept as the inner exception.
            Dim e As GALNOTIA.Exceptions.StandardException =
                New GALNOTIA.Exceptions.StandardException("Exception in AccessModelNodeEditor.OnDataContextChanged: " + Chr(13) + Chr(10) & ex.Message, ex)
            MainPanel.DataContext = New ExceptionView(e)
            GALNOTIA.Tools.LogManager.LogException(e)
        End Sub
    End Class

End Namespace
