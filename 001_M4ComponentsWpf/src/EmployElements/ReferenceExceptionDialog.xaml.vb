' Shows a modal notice that a row has references to other records. ShowDialog sets the owner, the
' reference data and the message, binds the window to itself and blocks until the window closes.
Imports System.Windows.Controls.Primitives
Imports GALNOTIA.EmployModel
Imports System.Windows

Namespace EmployElements
Public Class ReferenceExceptionDialog
    Private _ReferenceData As ReferenceData
    Private _Message As String
    Sub New()
        MyBase.New()

        Me.InitializeComponent()

        ' Insert code required on object creation below this point.
    End Sub
    Public Sub ShowDialog(referenceData As ReferenceData)
        If referenceData Is Nothing Then Throw New ArgumentNullException("referenceData")
        ' Here the owner is set at show time rather than in the constructor.
        Me.Owner = Application.Current.MainWindow
        Me.ReferenceData = referenceData
        ' The message is built from the row's Header plus a fixed English phrase, not taken from
        ' the resources.
        Me.Message = referenceData.EmployRow.Header & " has references to other records"

        ' The DataContext is assigned after both properties are set, because their setters raise
        ' no change notifications.
        Me.DataContext = Me
        MyBase.ShowDialog()
    End Sub
    Private Sub OnHeaderMouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles HeaderBorder.MouseDown
        If e.ChangedButton = Input.MouseButton.Left Then
            Me.DragMove()
        End If
    End Sub
    Public Property ReferenceData As ReferenceData
        Get
            Return _ReferenceData
        End Get
        Set(value As ReferenceData)
            _ReferenceData = value
        End Set
    End Property
    Public Property Message As String
        Get
            Return _Message
        End Get
        Set(value As String)
            _Message = value
        End Set
    End Property
End Class
End Namespace
