' Acts as a property-grid editor for a class definition: when its DataContext becomes a grid item,
' it finds the object owning that item, wraps a ClassDefinition in a ClassDefinitionView and binds
' the panel to it. The Test button then runs that same view and reports the result.
Imports System.Windows
Imports M4View
Imports M4View.Messaging
Imports Xceed.Wpf.Toolkit
Imports M4CreatorView.ApplicationModel
Imports M4CreatorWpf.Common
Imports GALNOTIA.ApplicationModel

Namespace ApplicationModel.CustomEditors
Public Class ClassDefinitionEditor
    Private view As ClassDefinitionView


    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If TypeOf DataContext Is PropertyGrid.PropertyItem Then
            Dim item As PropertyGrid.PropertyItem = DataContext
            Dim selectedObject As Object

            ' The owner is the value of a parent grid item for nested properties, or the grid's
            ' selected object at top level; any other kind of parent throws.
            If TypeOf item.ParentElement Is PropertyGrid.PropertyItem Then
                selectedObject = CType(item.ParentElement, PropertyGrid.PropertyItem).Value
            ElseIf TypeOf item.ParentElement Is M4CreatorWpf.Common.AppModelPropertyGrid Then
                selectedObject = CType(item.ParentElement, M4CreatorWpf.Common.AppModelPropertyGrid).SelectedObject
            Else
                Throw New Exception("TemplateEditor.OnDataContextChanged: Unexpected type of item.ParentElement: " & item.ParentElement.GetType.FullName)
            End If

            If TypeOf selectedObject Is ClassDefinition Then
                Dim classDefinition As ClassDefinition = selectedObject

                view = New ClassDefinitionView(classDefinition)
                MainPanel.DataContext = view
            End If
        End If
    End Sub
    Private Sub OnTest(sender As Object, e As RoutedEventArgs)
        Try
            view.Test()
            ' A test can finish without throwing and still fail; NotPassed and Message carry that
            ' result.
            If view.NotPassed Then
                MessageView.Show(view.Message, M4View.Messaging.MessageSeverity.Exception)
            End If
        Catch ex As Exception
            MessageView.Show("Exception in ClassDefinitionEditor.OnTest: " & vbCrLf & ex.Message, ex)
        End Try
    End Sub
End Class
End Namespace
