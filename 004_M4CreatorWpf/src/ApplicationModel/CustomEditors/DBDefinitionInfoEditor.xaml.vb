' Property-grid editor that wraps a DBDefinitionInfo value in a DBDefinitionView and binds its
' definitions combo box, and then the whole control, to that view.
Option Strict On
Option Explicit On
Option Infer Off

Imports M4View.Messaging
Imports System.Windows
Imports System.Windows.Markup
Imports Xceed.Wpf.Toolkit.PropertyGrid

Namespace ApplicationModel.CustomEditors
    
    ''' <summary>
    ''' Interaction logic for DBDefinitionInfoEditor.xaml
    ''' </summary>
    Public Partial Class DBDefinitionInfoEditor
        Inherits Controls.UserControl

        Public Sub New()
            MyBase.New()

            'Aggiunta questa chiamata per la finestra di progettazione.
            InitializeComponent()

        End Sub

        ''' <summary>
        ''' Does nothing unless the new context is a PropertyItem whose value is a DBDefinitionInfo.
        ''' </summary>
        Private Sub OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles MyBase.DataContextChanged
            If TypeOf Me.DataContext Is Xceed.Wpf.Toolkit.PropertyGrid.PropertyItem Then
                Dim item As PropertyItem = CType(Me.DataContext, PropertyItem)
                If TypeOf CType(item, CustomPropertyItem).Value Is GALNOTIA.ApplicationModel.DBDefinitionInfo Then
                    Dim info As GALNOTIA.ApplicationModel.DBDefinitionInfo = CType(CType(item, CustomPropertyItem).Value, GALNOTIA.ApplicationModel.DBDefinitionInfo)
                    Me.cmbDefinitions.DataContext = New M4CreatorView.ApplicationModel.DBDefinitionView(info)
                    ' Replacing the DataContext raises this handler again. The new context is a
                    ' DBDefinitionView, not a PropertyItem, so the second call does nothing and
                    ' the view stays as the control's context.
                    Me.DataContext = Me.cmbDefinitions.DataContext
                End If
            End If
        End Sub

    End Class

End Namespace
