' Property-grid editor that shows a TemplateView for the ClassDefinition owning the edited
' template property. It can be hosted in two ways and finds the ClassDefinition differently in
' each. Under a nested property item it uses that parent item's value. Directly in an
' AppModelPropertyGrid it uses the grid's selected object. Any other host raises an exception.
Option Strict On
Option Explicit On
Option Infer Off

Imports M4View.Messaging

Namespace ApplicationModel.CustomEditors
    
    ''' <summary>
    ''' Interaction logic for TemplateEditor.xaml
    ''' </summary>
    Partial Public Class TemplateEditor
        Inherits System.Windows.Controls.UserControl

        ''' <summary>
        ''' Ignores contexts that are not PropertyItems.
        ''' </summary>
        Private Sub OnDataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles MyBase.DataContextChanged
            If (TypeOf Me.DataContext Is Xceed.Wpf.Toolkit.PropertyGrid.PropertyItem) Then
                Dim item As Xceed.Wpf.Toolkit.PropertyGrid.PropertyItem = CType(Me.DataContext, Xceed.Wpf.Toolkit.PropertyGrid.PropertyItem)
                Dim value As Object
                ' The item's ParentElement distinguishes the two hosts. A parent PropertyItem
                ' means the editor sits under the single Template property. The grid itself means
                ' a top-level entry of the Templates collection.
                If (TypeOf CType(item, Xceed.Wpf.Toolkit.PropertyGrid.PropertyItemBase).ParentElement Is Xceed.Wpf.Toolkit.PropertyGrid.PropertyItem) Then
                    'Called by the PropertyItem of the ClassDefinition.Template field
                    value = CType(CType(CType(item, Xceed.Wpf.Toolkit.PropertyGrid.PropertyItemBase).ParentElement, Xceed.Wpf.Toolkit.PropertyGrid.PropertyItem), Xceed.Wpf.Toolkit.PropertyGrid.CustomPropertyItem).Value
                ElseIf (TypeOf CType(item, Xceed.Wpf.Toolkit.PropertyGrid.PropertyItemBase).ParentElement Is M4CreatorWpf.Common.AppModelPropertyGrid) Then
                    'Called by the PropertyItem of the ClassDefinition.Templates collection
                    value = CType(CType(item, Xceed.Wpf.Toolkit.PropertyGrid.PropertyItemBase).ParentElement, M4CreatorWpf.Common.AppModelPropertyGrid).SelectedObject
                Else
                    ' Any other host is reported at once, naming its runtime type, instead of
                    ' leaving the panel silently empty.
                    Throw New Exception("TemplateEditor.OnDataContextChanged: Unexpected type of item.ParentElement: " & CType(item, Xceed.Wpf.Toolkit.PropertyGrid.PropertyItemBase).ParentElement.GetType().FullName)
                End If

                ' If the resolved value is not a ClassDefinition, the panel's DataContext stays as
                ' it was.
                If (TypeOf value Is GALNOTIA.ApplicationModel.ClassDefinition) Then
                    Dim classDefinition As GALNOTIA.ApplicationModel.ClassDefinition = CType(value, GALNOTIA.ApplicationModel.ClassDefinition)
                    Me.MainPanel.DataContext = New M4CreatorView.ApplicationModel.TemplateView(classDefinition)
                End If
            End If
        End Sub

    End Class

End Namespace
