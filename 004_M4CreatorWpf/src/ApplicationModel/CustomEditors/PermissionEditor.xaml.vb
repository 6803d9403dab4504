' Property-grid editor for a PermissionRoles value. It wraps the value in a PermissionRolesView
' shown in its main panel. Its edit action hands that same view to PermissionDialog, where the
' button used decides whether the view's OK or Cancel runs.
Option Strict On
Option Explicit On
Option Infer Off

Imports M4View.Messaging
Imports System.Windows
Imports System.Windows.Markup
Imports Xceed.Wpf.Toolkit.PropertyGrid

Namespace ApplicationModel.CustomEditors
    
    ''' <summary>
    ''' Interaction logic for PermissionEditor.xaml
    ''' </summary>
    Public Partial Class PermissionEditor
        Inherits System.Windows.Controls.UserControl

        ''' <summary>
        ''' Created in OnDataContextChanged and shared with the dialog, so the panel and the dialog
        ''' work on a single view.
        ''' </summary>
        Private view As M4CreatorView.ApplicationModel.PermissionRolesView
        Public Sub New()
            MyBase.New()

            'Aggiunta questa chiamata per la finestra di progettazione.
            InitializeComponent()

        End Sub

        ''' <summary>
        ''' Only a PropertyItem whose value is PermissionRoles replaces the view. Any other context
        ''' keeps the previous one.
        ''' </summary>
        Private Sub OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles MyBase.DataContextChanged
            If TypeOf Me.DataContext Is Xceed.Wpf.Toolkit.PropertyGrid.PropertyItem Then
                Dim item As PropertyItem = CType(Me.DataContext, PropertyItem)
                If TypeOf CType(item, CustomPropertyItem).Value Is GALNOTIA.ApplicationModel.PermissionRoles Then
                    Dim permission As GALNOTIA.ApplicationModel.PermissionRoles = CType(CType(item, CustomPropertyItem).Value, GALNOTIA.ApplicationModel.PermissionRoles)
                    view = New M4CreatorView.ApplicationModel.PermissionRolesView(permission)
                    Me.MainPanel.DataContext = view
                End If
            End If
        End Sub

        Private Sub OnEdit(sender As Object, e As RoutedEventArgs)
            Dim dialog As New PermissionDialog()
            ' Blocks until the dialog closes, after which the panel shows the view in its
            ' committed or cancelled state.
            dialog.ShowDialog(Me.view)
        End Sub
    End Class

End Namespace
