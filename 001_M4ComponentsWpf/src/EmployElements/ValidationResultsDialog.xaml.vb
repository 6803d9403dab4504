' Modal dialog that shows a set of validation results under a header, owned by the application's
' main window. ShowDialog stores the header and results before setting DataContext to itself and
' opening, so bindings read both values. The header border lets the user drag the window with the
' left mouse button.
Imports System.Windows
Imports System.Windows.Input
Imports GALNOTIA.EmployModel

Namespace EmployElements

  Partial Public Class ValidationResultsDialog

#Region " Constructor "

    Sub New()

      ' Der Aufruf ist für den Designer erforderlich.
      InitializeComponent()

      ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

#End Region

#Region " Command ShowDialog "

    Public Overloads Sub ShowDialog(header As String, validationResults As ValidationResults)

      Me.Owner = Application.Current.MainWindow
      Me.Header = header
      _ValidationResults = validationResults
      DataContext = Me
      MyBase.ShowDialog()
    End Sub

#End Region

#Region " Command OnHeaderMouseDown "

    Private Sub OnHeaderMouseDown(sender As Object, e As MouseButtonEventArgs) Handles HeaderBorder.MouseDown
      If e.ChangedButton = MouseButton.Left Then DragMove()
    End Sub

#End Region

    Private _ValidationResults As ValidationResults
    Public ReadOnly Property ValidationResults As ValidationResults
      Get
        Return _ValidationResults
      End Get
    End Property

    Public Property Header As String


  End Class

End Namespace
