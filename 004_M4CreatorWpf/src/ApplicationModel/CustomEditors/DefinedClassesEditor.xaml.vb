' Property-grid editor that binds its combo box directly to the DefinedClasses value of the edited
' property, with no wrapping view.
Option Strict On
Option Explicit On
Option Infer Off

Imports M4View.Messaging
Imports System.Windows
Imports System.Windows.Markup
Imports Xceed.Wpf.Toolkit.PropertyGrid

Namespace ApplicationModel.CustomEditors
    
    ''' <summary>
    ''' Interaction logic for DefinedClassesEditor.xaml
    ''' </summary>
    Public Partial Class DefinedClassesEditor
        Inherits Controls.Grid

        Public Sub New()
            MyBase.New()

            'Aggiunta questa chiamata per la finestra di progettazione.
            InitializeComponent()

        End Sub

        ''' <summary>
        ''' Runs whenever the grid assigns a new item. Only a PropertyItem holding a DefinedClasses
        ''' value changes anything.
        ''' </summary>
        Private Sub OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles MyBase.DataContextChanged
            If TypeOf Me.DataContext Is Xceed.Wpf.Toolkit.PropertyGrid.PropertyItem Then
                Dim item As PropertyItem = CType(Me.DataContext, PropertyItem)
                If TypeOf CType(item, CustomPropertyItem).Value Is GALNOTIA.ApplicationModel.DefinedClasses Then
                    Dim definedClasses As GALNOTIA.ApplicationModel.DefinedClasses = CType(CType(item, CustomPropertyItem).Value, GALNOTIA.ApplicationModel.DefinedClasses)
                    ' The combo receives the model object itself, so XAML bindings act on
                    ' DefinedClasses directly. Other value types leave the combo's context
                    ' unchanged.
                    Me.DefinedClassesCombo.DataContext = definedClasses
                End If
            End If
        End Sub

    End Class

End Namespace
