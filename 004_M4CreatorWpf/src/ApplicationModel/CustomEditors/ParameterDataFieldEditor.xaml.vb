' Property-grid editor that picks which DataField feeds a ParameterField. Unlike the value-based
' editors, it reads the object being edited, the item's Instance. It caches that parameter field
' and its application model's data model. A click opens a selection dialog over the data model's
' items. The chosen field is accepted only if the parameter's access tree contains it; otherwise
' the user is warned.
Option Strict On
Option Explicit On
Option Infer Off

Imports M4View.Messaging
Imports System.Windows
Imports System.Windows.Markup
Imports Xceed.Wpf.Toolkit.PropertyGrid

Namespace ApplicationModel.CustomEditors
    
    ''' <summary>
    ''' Interaction logic for ParameterDataFieldEditor.xaml
    ''' </summary>
    Public Partial Class ParameterDataFieldEditor
        Inherits Controls.UserControl

        ''' <summary>
        ''' The object under edit. OnClick assigns the chosen field to it directly.
        ''' </summary>
        Private parameterField As GALNOTIA.ApplicationModel.ParameterField
        Private view As M4CreatorView.ApplicationModel.ParameterDataFieldView
        ''' <summary>
        ''' Taken from the parameter's AppModel when the context is set, and used as the source of
        ''' selectable fields.
        ''' </summary>
        Private dataModel As GALNOTIA.ApplicationModel.DataModel

        Public Sub New()
            MyBase.New()

            'Aggiunta questa chiamata per la finestra di progettazione.
            InitializeComponent()

        End Sub

        Private Sub OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles MyBase.DataContextChanged
            If TypeOf Me.DataContext Is Xceed.Wpf.Toolkit.PropertyGrid.PropertyItem Then
                Dim item As PropertyItem = CType(Me.DataContext, PropertyItem)
                ' Checks Instance rather than Value, because the editor changes a property of the
                ' parameter itself.
                If TypeOf item.Instance Is GALNOTIA.ApplicationModel.ParameterField Then
                    Me.parameterField = CType(item.Instance, GALNOTIA.ApplicationModel.ParameterField)
                    Me.dataModel = Me.parameterField.AppModel.DataModel

                    view = New M4CreatorView.ApplicationModel.ParameterDataFieldView(Me.parameterField)
                    Me.MainPanel.DataContext = view
                End If
            End If
        End Sub

        Private Sub OnClick(sender As Object, e As RoutedEventArgs)
            Dim dataModelView As New M4CreatorView.ApplicationModel.DataModelView(Me.dataModel)
            ' The dialog is asked for DataField items. A result that is Nothing or of another type
            ' fails the check below and leaves the parameter unchanged.
            Dim item As GALNOTIA.ApplicationModel.AppModelItem = M4CreatorView.Common.SelectAppModelItemView.ShowDialog(GetType(GALNOTIA.ApplicationModel.DataField), dataModelView.Items)
            If TypeOf item Is GALNOTIA.ApplicationModel.DataField Then
                Dim df As GALNOTIA.ApplicationModel.DataField = CType(item, GALNOTIA.ApplicationModel.DataField)
                ' A field outside the parameter's access tree is refused, so the parameter only
                ' ever refers to a field reachable from its own access node.
                If Me.parameterField.AccessNode.AccessModelNode.ContainsDataField(df) Then
                    Me.parameterField.ParameterDataField = df
                Else
                    MessageView.Show("The data field """ & df.Header & """ is not part of this access tree.", MessageSeverity.Warning)
                End If
            End If
        End Sub

    End Class

End Namespace
