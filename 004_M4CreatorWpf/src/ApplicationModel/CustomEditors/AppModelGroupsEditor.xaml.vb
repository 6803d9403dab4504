' Property-grid editor for an AppModelGroups value. When the grid sets a PropertyItem as
' DataContext, the editor wraps the item's value in an AppModelGroupsView and shows it in the
' header. The edit action opens AppModelGroupsDialog on that same view. The view field links the
' two handlers, so the dialog edits exactly what the header shows.
Option Strict On
Option Explicit On
Option Infer Off

Imports M4View.Messaging
Imports System.Windows
Imports System.Windows.Markup
Imports Xceed.Wpf.Toolkit.PropertyGrid

Namespace ApplicationModel.CustomEditors
    
    ''' <summary>
    ''' Interaction logic for AppModelGroupsEditor.xaml
    ''' </summary>
    Public Partial Class AppModelGroupsEditor
        Inherits System.Windows.Controls.Grid

        ''' <summary>
        ''' Set only by OnDataContextChanged and passed by OnEdit to the dialog.
        ''' </summary>
        Private view As M4CreatorView.ApplicationModel.AppModelGroupsView

        Public Sub New()
            MyBase.New()
            InitializeComponent()
        End Sub

        ''' <summary>
        ''' If the value is of any other type, the previous view and header context stay in place.
        ''' </summary>
        Private Sub OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles MyBase.DataContextChanged
            If TypeOf Me.DataContext Is Xceed.Wpf.Toolkit.PropertyGrid.PropertyItem Then
                Dim item As PropertyItem = CType(Me.DataContext, PropertyItem)
                If TypeOf CType(item, CustomPropertyItem).Value Is GALNOTIA.ApplicationModel.AppModelGroups Then
                    Dim applicationModelGroups As GALNOTIA.ApplicationModel.AppModelGroups = CType(CType(item, CustomPropertyItem).Value, GALNOTIA.ApplicationModel.AppModelGroups)
                    view = New M4CreatorView.ApplicationModel.AppModelGroupsView(applicationModelGroups)
                    Me.txtHeader.DataContext = view
                End If
            End If
        End Sub

        Private Sub OnEdit(sender As Object, e As RoutedEventArgs)
            Dim dialog As New AppModelGroupsDialog()
            ' Sharing the view lets changes made in the dialog appear in the header bindings.
            dialog.DataContext = Me.view
            dialog.ShowDialog()
        End Sub
    End Class

End Namespace
