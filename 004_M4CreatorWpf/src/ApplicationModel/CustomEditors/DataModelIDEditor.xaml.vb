' Grid editor whose button opens DataModelIDDialog for the item's DataModelIDObject and writes the
' returned ID back to it; exceptions from the dialog are shown in a message box.
Imports System.Windows
Imports GALNOTIA.ApplicationModel
Imports M4View
Imports M4View.Messaging
Imports Xceed.Wpf.Toolkit
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes

Namespace ApplicationModel.CustomEditors
Public Class DataModelIDEditor

    Public Sub New()
        InitializeComponent()
    End Sub
    Private Sub OnEditDataModelID(sender As Object, e As RoutedEventArgs)
        Try
            EditDataModelID()
        Catch ex As Exception
            MessageView.Show("Exception in DataModelIDEditor.OnEditDataModelID: " & ex.Message, ex)
        End Try
    End Sub
    Private Sub EditDataModelID()
        Dim dialogWindow As New DataModelIDDialog
        Dim dataModelIDValue As DataModelIDObject = DirectCast(DataContext, PropertyGrid.PropertyItem).Value
        Dim result As Object = dialogWindow.ShowDialog(dataModelIDValue)
        ' Nothing means the dialog was cancelled, so the current ID is kept.
        If result IsNot Nothing Then
            If TypeOf result Is Exception Then
                Dim ex As Exception = result
                MessageView.Show("Exception in DataModelIDEditor.OnEditDataModelID: " & ex.Message, ex)
            End If
            ' The boxed result unboxes back to a nullable integer; only a value with HasValue
            ' replaces the ID.
            Dim id As Integer? = result
            If id.HasValue Then
                dataModelIDValue.ID = id.Value
            End If
        End If
    End Sub
End Class
End Namespace
