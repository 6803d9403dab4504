' Code-behind for a result list control. It sets its DataContext to itself and exposes the search
' result view it was constructed with. The mouse handler first looks among the view's open child
' items for an employee view showing the selected record, and selects that view if it finds one.
' Only when none matches does it ask the shared component commons to read the record. Refresh
' passes straight to the view.
Imports GALNOTIA
Imports M4ComponentsView.EmployComponents
Imports M4ComponentsView.EmployElements
Imports M4View.Messaging
Imports System.Windows
Imports System.Windows.Input

Namespace EmployElements

  Partial Public Class ResultControl
    Inherits M4LibWpf.Components.ComponentControl

    Private ComponentCommons As ComponentCommons

#Region " Constructor "

    Sub New(view As SearchResultView,
            ByVal ComponentCommons As ComponentCommons
            )
      MyBase.New

      ' Der Aufruf ist für den Designer erforderlich.
      InitializeComponent()

      ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
      _View = view
      Me.ComponentCommons = ComponentCommons
      DataContext = Me

    End Sub


    Private WithEvents _View As SearchResultView
    Public ReadOnly Property View As SearchResultView
      Get
        Return _View
      End Get
    End Property

#End Region

#Region " Command OnOpenRecord "

    Private Sub OnOpenRecord(sender As Object, e As MouseButtonEventArgs)
      Try
        ' With no selection there is no row to compare or read, so the user is told and nothing
        ' else happens.
        If View.SelectedItem Is Nothing Then
          MessageView.Show(Tools.Resources.GetString("ExprNoRecordSelected"), M4View.Messaging.MessageSeverity.Exception)
          Exit Sub
        End If
        For Each item In View.ChildItems
          If TypeOf item Is EmployView Then
            Dim childEmployView As EmployView = DirectCast(item, EmployView)
            ' The selected row's M4ID value is converted to a Guid through the child's adapter so
            ' it can be compared with the loaded row's ID. A match ends the handler, so an already
            ' open record is not read a second time.
            If childEmployView.EmployRow.M4ID = childEmployView.EmployRow.AccessNode.DataNode.DBAdapter.ConvertToGuid(View.SelectedItem.Row("M4ID")) Then
              childEmployView.IsSelected = True
              Exit Sub
            End If
          End If
        Next
        ComponentCommons.ReadEmploy(View.SelectedItem.Row, View.Search, View)
      Catch ex As Exception
        MessageView.Show("Exception in ResultControl.OnOpenRecord:" & vbCrLf & ex.Message, ex)
      End Try
    End Sub

#End Region

#Region " Command OnRefresh "

    Private Sub OnRefresh(sender As Object, e As RoutedEventArgs)
      View.Refresh()
    End Sub

#End Region

  End Class

End Namespace
