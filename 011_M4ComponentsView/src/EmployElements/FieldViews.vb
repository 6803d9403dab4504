Imports GALNOTIA.ConversationAdapter

Namespace EmployElements

    ''' <summary>A custom template for a record field; the WPF side returns a DataTemplate.</summary>
    Public Interface IEmployFieldTemplate
        Function GetDataTemplate(view As EmployFieldView) As Object
    End Interface

    ''' <summary>A custom template for a search parameter; the WPF side returns a DataTemplate.</summary>
    Public Interface ISearchFieldTemplate
        Function GetDataTemplate(view As SearchParameterView) As Object
    End Interface

    ''' <summary>
    ''' SaveRecord and SaveAndClose are the same dialogs as BeforeSaving and BeforeClossing, under
    ''' the names the record component passes.
    ''' </summary>
    Public Enum EditedFieldsDialogType
        BeforeSaving
        BeforeClossing
        SaveRecord = BeforeSaving
        SaveAndClose = BeforeClossing
    End Enum

    ''' <summary>One field of a record form.</summary>
    Public Class EmployFieldView
        Inherits DataObject

        Public Sub New(employField As EmployField, employRowView As EmployRowView)
            Me.EmployField = employField
            Me.EmployRowView = employRowView
        End Sub

        Public ReadOnly Property EmployField As EmployField

        Public ReadOnly Property EmployRowView As EmployRowView

        Private _ExceptionMessage As String
        ''' <summary>Why no template could be chosen for the field.</summary>
        Public Property ExceptionMessage As String
            Get
                Return _ExceptionMessage
            End Get
            Set(value As String)
                _ExceptionMessage = value
                RaisePropertyChanged("ExceptionMessage")
            End Set
        End Property

        ''' <summary>The stored values of the field, read from the history table on each call.</summary>
        Public ReadOnly Property HistoryItems As List(Of HistoryItem)
            Get
                Return EmployReader.ReadChangeHistory(EmployField)
            End Get
        End Property

        Private _CallCommand As CommandView
        ''' <summary>
        ''' Dials the field's number through the voice adapter of the client model. The call data
        ''' carries the record, so the adapter links the call to it.
        ''' </summary>
        Public ReadOnly Property CallCommand As CommandView
            Get
                If _CallCommand Is Nothing Then
                    _CallCommand = New CommandView(AddressOf OnCall) With {
                        .Header = Tools.Resources.GetString("VerbCall"),
                        .Icon = "PhoneIcon"}
                End If
                Return _CallCommand
            End Get
        End Property

        Private Sub OnCall(parameter As Object)
            Try
                M4App.ClientAppModel.ComponentModel.SelectedVoiceAdapter.MakeCall(New EmployCallData With {
                    .Number = EmployField.FieldValue.ValueString,
                    .EmployRow = EmployRowView.EmployRow})
            Catch ex As Exception
                M4View.Messaging.MessageView.Show("Exception in EmployFieldView.OnCall:" & vbCrLf & ex.Message, ex)
            End Try
        End Sub

    End Class

    ''' <summary>One search parameter of a search form.</summary>
    Public Class SearchParameterView
        Inherits DataObject

        Public Sub New(searchParameterField As SearchParameterField, componentCommons As ComponentCommons)
            Me.SearchParameterField = searchParameterField
            Me.ComponentCommons = componentCommons
        End Sub

        Public ReadOnly Property SearchParameterField As SearchParameterField

        Public ReadOnly Property ComponentCommons As ComponentCommons

        Private _ExceptionMessage As String
        Public Property ExceptionMessage As String
            Get
                Return _ExceptionMessage
            End Get
            Set(value As String)
                _ExceptionMessage = value
                RaisePropertyChanged("ExceptionMessage")
            End Set
        End Property

    End Class

End Namespace
