' Shows a modal prompt about a row's unsaved edits and reports which button the user pressed.
' ShowDialog picks the buttons, header and message for the requested dialog type, refreshes the
' row's list of edited fields, binds the window to itself and then blocks. Each button handler
' stores its choice in MessageResult and closes the window, so callers read MessageResult after
' ShowDialog returns. The header and message properties raise no change notifications, so they
' must all be set before the DataContext is assigned.
Imports System.Windows.Controls.Primitives
Imports M4View.Messaging
Imports M4ComponentsView.EmployElements
Imports System.Windows

Namespace EmployElements
Public Class EditedFieldsDialog

    Private _EmployRowView As EmployRowView
    Private _Header As String
    Private _Message As String
    ''' <summary>
    ''' All four buttons start collapsed; ShowDialog makes visible only the buttons that the chosen
    ''' dialog type needs.
    ''' </summary>
    Private _OKVisibilty As Visibility = Visibility.Collapsed
    Private _YesVisibilty As Visibility = Visibility.Collapsed
    Private _NoVisibilty As Visibility = Visibility.Collapsed
    Private _CancelVisibilty As Visibility = Visibility.Collapsed
    ''' <summary>
    ''' Only the four button handlers set this, so closing the window any other way leaves it at its
    ''' initial value.
    ''' </summary>
    Public MessageResult As M4View.Messaging.MessageResult
    ''' <summary>
    ''' DragMove only works while the left button is down, so other buttons are ignored here.
    ''' </summary>
    Private Sub OnHeaderMouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles HeaderBorder.MouseDown
        If e.ChangedButton = Input.MouseButton.Left Then
            Me.DragMove()
        End If
    End Sub

    Sub New()
        MyBase.New()
        Me.InitializeComponent()
        ' Owning the window to the main window keeps the dialog over it.
        Me.Owner = Application.Current.MainWindow
    End Sub
    Public Sub ShowDialog(dialogType As EditedFieldsDialogType, employRowView As EmployRowView)
        If employRowView Is Nothing Then Throw New ArgumentNullException("employRowView")
        Select Case dialogType

            ' Before saving, only OK and Cancel are offered; the row's Header is passed with the
            ' "[Object]" token to the resource lookup.
            Case EditedFieldsDialogType.BeforeSaving
                OKVisibilty = Visibility.Visible
                CancelVisibilty = Visibility.Visible
                Header = GALNOTIA.Tools.Resources.GetString("VerbSave")
                Message = GALNOTIA.Tools.Resources.GetString("QustSaveObject", "[Object]", employRowView.Header)

            ' Before closing, Yes, No and Cancel are offered, so the caller can save, discard or
            ' abort.
            Case EditedFieldsDialogType.BeforeClossing
                YesVisibilty = Visibility.Visible
                NoVisibilty = Visibility.Visible
                CancelVisibilty = Visibility.Visible
                Header = GALNOTIA.Tools.Resources.GetString("VerbClose")
                Message = GALNOTIA.Tools.Resources.GetString("QustSaveObjectBeforeClosing", "[Object]", employRowView.Header)

            ' An unknown type throws before anything is shown or bound.
            Case Else
                Throw New GALNOTIA.Exceptions.StandardException("Unexpected EditedFieldsDialogType: " & dialogType.ToString)

        End Select

        ' The edited-fields list is rebuilt from the row right before display, so the dialog lists
        ' the current edits rather than stale ones.
        employRowView.EditedFieldsNodes = employRowView.EmployRow.GetEditedFieldsNodes()
        Me.EmployRowView = employRowView
        ' This comes after every property is set, because the setters raise no notifications and
        ' bindings would not see later changes.
        Me.DataContext = Me
        MyBase.ShowDialog()

    End Sub
    Public Property EmployRowView As EmployRowView
        Get
            Return _EmployRowView
        End Get
        Set(value As EmployRowView)
            _EmployRowView = value
        End Set
    End Property
    Public Property Header As String
        Get
            Return _Header
        End Get
        Set(value As String)
            _Header = value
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
    Public Property OKVisibilty As Visibility
        Get
            Return _OKVisibilty
        End Get
        Set(value As Visibility)
            _OKVisibilty = value
        End Set
    End Property
    Public Property YesVisibilty As Visibility
        Get
            Return _YesVisibilty
        End Get
        Set(value As Visibility)
            _YesVisibilty = value
        End Set
    End Property
    Public Property NoVisibilty As Visibility
        Get
            Return _NoVisibilty
        End Get
        Set(value As Visibility)
            _NoVisibilty = value
        End Set
    End Property
    Public Property CancelVisibilty As Visibility
        Get
            Return _CancelVisibilty
        End Get
        Set(value As Visibility)
            _CancelVisibilty = value
        End Set
    End Property
    ''' <summary>
    ''' Each handler records its result and then closes the window, which ends the blocking
    ''' ShowDialog call.
    ''' </summary>
    Private Sub OnOK(sender As Object, e As RoutedEventArgs)
        Me.MessageResult = M4View.Messaging.MessageResult.OK
        Me.Close()
    End Sub
    Private Sub OnYes(sender As Object, e As RoutedEventArgs)
        Me.MessageResult = M4View.Messaging.MessageResult.Yes
        Me.Close()
    End Sub
    Private Sub OnNo(sender As Object, e As RoutedEventArgs)
        Me.MessageResult = M4View.Messaging.MessageResult.No
        Me.Close()
    End Sub
    Private Sub OnCancel(sender As Object, e As RoutedEventArgs)
        Me.MessageResult = M4View.Messaging.MessageResult.Cancel
        Me.Close()
    End Sub
End Class
End Namespace
