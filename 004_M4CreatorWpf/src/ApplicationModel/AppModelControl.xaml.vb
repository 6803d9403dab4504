' Hosts the application-model editor UI. AppModelControl builds one AppModelControlView, points
' the dialog views at this project's WPF dialog classes, and makes that view its DataContext. The
' nested editor and open controls pick the view up through their own DataContextChanged handlers.
' They then forward tree selections and hyperlink clicks to that shared view. When the application
' closes, AppModelControl asks the view whether unsaved changes allow it to close.
Imports System.Windows
Imports System.Windows.Controls
Imports GALNOTIA.ApplicationModel
Imports M4CreatorView.ApplicationModel
Imports M4CreatorView.Common
Imports System.Windows.Threading
Imports M4LibWpf.Components
Namespace ApplicationModel
    ''' <summary>
    ''' Interaction logic for AppModelControl.xaml
    ''' </summary>
    Public Class AppModelControl
        Inherits ComponentControl

        Dim view As AppModelControlView
        Public Sub New()
            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            view = New AppModelControlView(Me)

            ' Each dialog view, reached through its type name, is given a concrete dialog class
            ' from this project via ImplementationType. This happens before DataContext is set
            ' below.
            SelectAppModelItemView.ImplementationType = GetType(Common.SelectAppModelItemDialog)
            DeleteDBObjectDialogView.ImplementationType = GetType(DeleteTableDialog)

            DBCreationOptionsView.ImplementationType = GetType(DBCreationOptionsDialog)
            DBReportView.ImplementationType = GetType(DBReportDialog)
            UpdateIDFieldView.ImplementationType = GetType(UpdateIDFieldDialog)

            ' Setting DataContext last means the view is fully configured before bindings and the
            ' child controls' DataContextChanged handlers receive it.
            DataContext = view

        End Sub

        ''' <summary>
        ''' This only ever sets cancel, never clears it. Closing is vetoed when the model has
        ''' changes and CloseAppModelOnAppClosing returns False. An unchanged model leaves cancel as
        ''' it was passed in.
        ''' </summary>
        Public Overrides Sub OnClosing(ByRef cancel As Boolean)
            If view.AppModelIsChanged Then
                If view.CloseAppModelOnAppClosing() = False Then
                    cancel = True
                End If
            End If

        End Sub
    End Class

    Public Class AppModelEditorControl
        Inherits UserControl
        Dim view As AppModelControlView

        Public Sub New()

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.


        End Sub
        Private Sub AppModelEditorControl_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
            ' CType yields Nothing for a null DataContext and throws if the DataContext is another
            ' type. OnTreeViewItemChanged relies on the view cached here.
            view = CType(DataContext, AppModelControlView)
        End Sub

        Private Sub OnTreeViewItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
            Dim tree As TreeView = CType(sender, TreeView)
            ' Any selection that is not an AppModelItemView clears SelectedItemView, and so does
            ' having no selection at all.
            If TypeOf tree.SelectedItem Is AppModelItemView Then
                view.SelectedItemView = DirectCast(tree.SelectedItem, AppModelItemView)
            Else
                view.SelectedItemView = Nothing
            End If
        End Sub
    End Class

    Public Class AppModelOpenControl
        Inherits UserControl
        Dim view As AppModelControlView

        Public Sub New()

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.


        End Sub
        Private Sub AppModelOpenControl_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
            view = CType(DataContext, AppModelControlView)
        End Sub

        Private Sub OnOpen(sender As Object, e As RoutedEventArgs)
            ' Clicks from anything but a Hyperlink whose Tag is an AppModelInfo are ignored.
            ' OnDelete applies the same checks before deleting.
            If TypeOf sender Is Documents.Hyperlink Then
                Dim link As Documents.Hyperlink = CType(sender, Documents.Hyperlink)
                If TypeOf link.Tag Is GALNOTIA.DataAdapter.AppModelInfo Then
                    Dim item As GALNOTIA.DataAdapter.AppModelInfo = CType(link.Tag, GALNOTIA.DataAdapter.AppModelInfo)
                    view.OpenAppModel(item)
                End If
            End If
        End Sub

        Private Sub OnDelete(sender As Object, e As RoutedEventArgs)
            If TypeOf sender Is Documents.Hyperlink Then
                Dim link As Documents.Hyperlink = CType(sender, Documents.Hyperlink)
                If TypeOf link.Tag Is GALNOTIA.DataAdapter.AppModelInfo Then
                    Dim item As GALNOTIA.DataAdapter.AppModelInfo = CType(link.Tag, GALNOTIA.DataAdapter.AppModelInfo)
                    view.DeleteAppModel(item)
                End If
            End If
        End Sub

    End Class
End Namespace
