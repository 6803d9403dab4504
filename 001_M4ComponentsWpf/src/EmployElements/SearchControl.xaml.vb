' Code-behind for the search panel. Its button handlers delegate adding a record, opening the
' result list, exporting and resetting to the SearchView passed in at construction. DataContext is
' the control itself, so bindings reach the view through the View property. Each handler catches
' any exception and reports it through MessageView instead of letting it propagate.
Imports GALNOTIA
Imports M4ComponentsView.EmployElements
Imports M4View.Messaging
Imports System.Windows

Namespace EmployElements

  Partial Public Class SearchControl
    Inherits M4LibWpf.Components.ComponentControl

#Region " Constructor "

    Sub New(view As SearchView)
      MyBase.New

      ' Der Aufruf ist für den Designer erforderlich.
      InitializeComponent()

      ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
      _View = view
      DataContext = Me

    End Sub


    ''' <summary>
    ''' WithEvents allows this class to handle the view's events; the field is set once in the
    ''' constructor and only read afterwards through View.
    ''' </summary>
    Private WithEvents _View As SearchView
    Public ReadOnly Property View As SearchView
      Get
        Return _View
      End Get
    End Property

#End Region

#Region " Command OnAddRecord "

    Private Sub OnAddRecord(sender As Object, e As RoutedEventArgs)
      Try
        View.AddRecord()
      Catch ex As Exception
        MessageView.Show(Tools.Resources.GetString("ExprAddRecordFailedColon") & vbCrLf & ex.Message, ex)
      End Try
    End Sub

#End Region

#Region " Command OnOpenEmployList "

    Private Sub OnOpenEmployList(sender As Object, e As RoutedEventArgs)
      Try
        View.OpenEmployList()
      Catch ex As Exception
        MessageView.Show(Tools.Resources.GetString("ExprOpenResultListFailedColon") & vbCrLf & ex.Message, ex)
      End Try
    End Sub

#End Region

#Region " Command Export "

    Private Sub OnExport(sender As Object, e As RoutedEventArgs)
      Try
        View.OnExport()
      Catch ex As Exception
        MessageView.Show(Tools.Resources.GetString("ExprExportFailedColon") & vbCrLf & ex.Message, ex)
      End Try
    End Sub

#End Region

#Region " Command OnReset "

    Private Sub OnReset(sender As Object, e As RoutedEventArgs)
      Try
        View.Reset()
      Catch ex As Exception
        MessageView.Show("Exception in SearchControl.OnReset:" & vbCrLf & ex.Message, ex)
      End Try
    End Sub

#End Region

  End Class

End Namespace
