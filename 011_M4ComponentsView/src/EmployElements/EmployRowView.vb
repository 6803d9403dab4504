Namespace EmployElements

    ''' <summary>
    ''' Navigation node of one record row. A view is made for every child row, below this one, and
    ''' the header follows the row's header.
    ''' </summary>
    Public Class EmployRowView
        Inherits ComponentView

        Public Sub New(parent As ComponentView, employRow As EmployRow, componentCommons As ComponentCommons)
            MyBase.New(parent)
            Me.EmployRow = employRow
            Me.ComponentCommons = componentCommons
            Header = employRow.Header
            AddHandler employRow.PropertyChanged, AddressOf OnEmployRowPropertyChanged
            For Each field In employRow.Fields
                EmployFieldViews.Add(New EmployFieldView(field, Me))
            Next
            For Each childNode In employRow.ChildNodes
                For Each childRow In childNode.Rows
                    Dim childView As New EmployRowView(Me, childRow, componentCommons)
                Next
            Next
        End Sub

        Private Sub OnEmployRowPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            If e.PropertyName = "Header" Then Header = EmployRow.Header
        End Sub

        Public ReadOnly Property EmployRow As EmployRow

        Public ReadOnly Property ComponentCommons As ComponentCommons

        ''' <summary>The fields of the row, in the order of its access node.</summary>
        Public ReadOnly Property EmployFieldViews As New ObservableCollection(Of EmployFieldView)

        Private _EditedFieldsNodes As List(Of EditedFieldsNode)
        ''' <summary>The edited fields as the edited-fields dialog shows them; set before it opens.</summary>
        Public Property EditedFieldsNodes As List(Of EditedFieldsNode)
            Get
                Return _EditedFieldsNodes
            End Get
            Set(value As List(Of EditedFieldsNode))
                _EditedFieldsNodes = value
                RaisePropertyChanged("EditedFieldsNodes")
            End Set
        End Property

        ''' <summary>True for the view of a whole record, the root of its rows.</summary>
        Public ReadOnly Property IsEmploy As Boolean
            Get
                Return TypeOf Me Is EmployView
            End Get
        End Property

        ''' <summary>The record view this row belongs to.</summary>
        Public ReadOnly Property EmployView As EmployView
            Get
                Dim view As ComponentView = Me
                Do Until TypeOf view Is EmployView
                    view = view.Parent
                Loop
                Return DirectCast(view, EmployView)
            End Get
        End Property

#Region "Delete"

        Public ReadOnly Property DeleteCommand As CommandView

        ''' <summary>The command passes this view to the handler.</summary>
        Public Sub AddDeleteCommand(deleteFunction As ICommandFunction)
            _DeleteCommand = New CommandView(deleteFunction) With {
                .Header = Tools.Resources.GetString("VerbDelete"),
                .Icon = "DeleteIcon",
                .Parameter = Me}
            ContextMenuItems.Add(DeleteCommand)
        End Sub

        ''' <summary>
        ''' Throws PermissionException without delete permission, ValidationException for results
        ''' that forbid deleting, and ReferenceException while other records refer to a stored row.
        ''' </summary>
        Public Sub CheckDelete()
            If Not EmployRow.DeletePermission Then
                Throw New PermissionException(Tools.Resources.GetString("ExprNoDeletePermission"))
            End If
            If EmployRow.ContainsNoDeletingValidation Then
                Throw New ValidationException(EmployRow.NoDeletingValidationResults)
            End If
            If Not EmployRow.IsNew Then
                Dim references = EmployReader.GetReferences(EmployRow, True)
                If references.SelectionReferences.Count <> 0 OrElse references.ChildReferences.Count <> 0 Then
                    Throw New ReferenceException(references)
                End If
            End If
        End Sub

        ''' <summary>Deletes the row with its child rows and closes the view.</summary>
        Public Sub Delete()
            EmployRow.Delete()
            Close()
        End Sub

#End Region

#Region "New child rows"

        Public ReadOnly Property NewChildCommandsAdded As Boolean

        ''' <summary>One command for each child node the user may add rows to.</summary>
        Public Sub AddNewChildCommands()
            Dim childNodes As New List(Of AccessNode)(EmployRow.AccessNode.ChildNodes)
            If EmployRow.AccessNode.IsAccessRootNodeType Then childNodes.AddRange(EmployRow.AccessNode.AccessRootNode.ChildRootNodes)
            For Each childNode In childNodes
                If childNode.CanAdd Then
                    ContextMenuItems.Add(New CommandView(AddressOf OnAddChild) With {
                        .Header = Tools.Resources.GetString("VerbNewObject", "[Object]", childNode.SingularHeader),
                        .Icon = "NewIcon",
                        .Parameter = childNode})
                End If
            Next
            _NewChildCommandsAdded = True
        End Sub

        Private Sub OnAddChild(parameter As Object)
            Try
                Dim childRow As New EmployRow(EmployRow, DirectCast(parameter, AccessNode))
                ComponentCommons.AddEmploy.Invoke(Me, New EmployRowView(Me, childRow, ComponentCommons))
            Catch ex As Exception
                M4View.Messaging.MessageView.Show(Tools.Resources.GetString("ExprAddRecordFailedColon") & vbCrLf & ex.Message, ex)
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' A record releases its lock and field links; a child row only leaves the record's tree.
        ''' </summary>
        Public Overrides Sub Close()
            If IsEmploy Then
                EmployRow.Close()
            Else
                EmployRow.RemoveFromEmployTree()
            End If
            RemoveHandler EmployRow.PropertyChanged, AddressOf OnEmployRowPropertyChanged
            MyBase.Close()
        End Sub

    End Class

End Namespace
