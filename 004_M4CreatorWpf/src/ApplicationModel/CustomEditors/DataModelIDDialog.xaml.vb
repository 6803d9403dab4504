' Modal dialog for choosing a new four-digit data model ID. ShowDialog stores the current ID
' object, proposes a random ID and returns whatever NewDataModelID holds when the window closes;
' Cancel clears it to Nothing first. ChangedAndConfirmed combines the confirmation flag, the range
' check and the comparison with the current ID, and each setter that affects it raises a change
' notification for it.
Imports System.Windows
Imports System.Windows.Input
Imports System.ComponentModel
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.DataAdapter
Imports M4View.Messaging

Namespace ApplicationModel.CustomEditors
Public Class DataModelIDDialog
    Inherits Window
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Sub New()
        InitializeComponent()
        Me.Owner = Application.Current.MainWindow
        Me.DataContext = Me
    End Sub

    Private Sub OnHeaderMouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles HeaderBorder.MouseDown
        If e.ChangedButton = MouseButton.Left Then
            ' Lets the window be dragged by its header with the left mouse button.
            Me.DragMove()
        End If
    End Sub

    Public Function ShowDialog(dataModelIDValue As DataModelIDObject) As Integer?
        Dim rnd As New Random
        Me.dataModelIDValue = dataModelIDValue
        RaisePropertyChanged("dataModelIDValue")
        ' Random.Next excludes its upper bound, so the proposed ID lies between 1000 and 9998 and
        ' always passes the setter's range check.
        Me.NewDataModelID = rnd.Next(1000, 9999)
        MyBase.ShowDialog()
        Return Me.NewDataModelID
    End Function

    ''' <summary>The XAML shows its ID as the presently assigned value.</summary>
    Public Property dataModelIDValue As DataModelIDObject

    Public Property NewDataModelID As Integer?
        Get
            Return _NewDataModelID
        End Get
        Set(value As Integer?)
            ' With a Nothing value the comparison gives Nothing, which If treats as false, so
            ' Cancel can store Nothing without throwing.
            If value < 1000 OrElse value > 9999 Then
                ' The flag is set before throwing, so ChangedAndConfirmed turns false while the
                ' rejected value is not stored.
                wrongValue = True
                RaisePropertyChanged("ChangedAndConfirmed")
                Throw New Exception("Value for DataModelID must be from 1000 to 9999.")
            End If
            _NewDataModelID = value
            wrongValue = False
            RaisePropertyChanged("NewDataModelID")
            RaisePropertyChanged("ChangedAndConfirmed")
        End Set
    End Property
    Private _NewDataModelID As Integer?

    Public Property Confirmed As Boolean
        Get
            Return _Confirmed
        End Get
        Set(value As Boolean)
            _Confirmed = value
            RaisePropertyChanged("Confirmed")
            RaisePropertyChanged("ChangedAndConfirmed")
        End Set
    End Property
    Private _Confirmed As Boolean
    Public ReadOnly Property ChangedAndConfirmed As Boolean
        Get
            If Not Confirmed Then
                Return False
            End If
            If wrongValue Then
                Return False
            End If
            If Not NewDataModelID.HasValue Then
                Return False
            End If
            ' Example: a current ID of 4321 and a new value of 4321 gives false, because nothing
            ' would change.
            If NewDataModelID.Value = dataModelIDValue.ID Then
                Return False
            End If
            Return True
        End Get
    End Property
    Dim wrongValue As Boolean

    Private Sub OnCancelClick(sender As Object, e As RoutedEventArgs)
        NewDataModelID = Nothing
        Me.Close()
    End Sub

    Private Sub OnAssign(sender As Object, e As RoutedEventArgs)
        Try
            ' The window closes without touching NewDataModelID, so the caller receives the value
            ' shown in the dialog.
            DBObjectsAdapter.DropM4IdentifierObjects(dataModelIDValue.DataModel)
            Me.Close()
        Catch ex As Exception
            MessageView.Show("Exception in DataModelIDEditor.OnEditDataModelID: " & ex.Message, ex)
        End Try
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Overridable Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
End Namespace
