' Lists the Fields of one data node as DataFieldView children under the header "Fields". It also
' offers a command that appends a new field to the node. Views for existing fields are built once
' in the constructor. A field created by the command is also pushed to the access node views and
' selection list views attached to the node. The database methods pass the request on to every
' listed field view in order.
Imports GALNOTIA.ApplicationModel

Public Class DataFieldsView
	Inherits AppModelNodeView

	Private _dataFieldViews As List(Of DataFieldView)

	Public Property DataNode As DataNode

	Public Property DataNodeView As DataNodeView

	Public Sub New(dataNodeView As DataNodeView)
		MyBase.New(dataNodeView.DataNode)
		Me.DataNodeView = dataNodeView
		Me.DataNode = dataNodeView.DataNode
		AddDataFields(dataNodeView.DataNode)
		_AddFieldCommand = New M4View.Common.CommandView(AddressOf OnAddFieldCommand)
		_AddFieldCommand.Header = "Add Data Field"
		' The command is disabled when the node's field collection is fixed, so a new field cannot
		' be added from this view.
		_AddFieldCommand.IsEnabled = Not DataNode.IsFixedFieldCollection
	End Sub

	Public Overrides ReadOnly Property Header As String
		Get
			Return "Fields"
		End Get
	End Property

	Public ReadOnly Property DataFieldViews As List(Of DataFieldView)
		Get
			If _dataFieldViews Is Nothing Then _dataFieldViews = New List(Of DataFieldView)
			Return _dataFieldViews
		End Get
	End Property

	Private _AddFieldCommand As M4View.Common.CommandView
	Public ReadOnly Property AddFieldCommand As M4View.Common.CommandView
		Get
			Return _AddFieldCommand
		End Get
	End Property

	Private Sub OnAddFieldCommand(parameter As Object)
		Try
			' A failure while creating or wiring the field is shown in a message view and not
			' rethrown.
			AddDataField(DataNode.AddNewField(), True)
		Catch ex As Exception
			M4View.Messaging.MessageView.Show("Exception in DataFieldsView.OnAddFieldCommand:" & vbNewLine & ex.Message, ex)
		End Try
	End Sub

	Private Sub AddDataFields(node As DataNode)
		For Each dataField In node.Fields
			AddDataField(dataField, False)
		Next
	End Sub


	''' <summary>
	''' Each field view goes into both DataFieldViews and Items. Only new fields are passed on to
	''' the attached views, and only when AppModelView is set.
	''' </summary>
	Private Sub AddDataField(dataField As DataField, isNew As Boolean)
		Dim dataFieldView = New DataFieldView(dataField)
		DataFieldViews.Add(dataFieldView)
		Me.Items.Add(dataFieldView)
		If isNew AndAlso AppModelView IsNot Nothing Then
			For Each anv In AppModelView.AccessModelView.GetAttachedAccessNodeViews(DataNode)
				anv.FieldsView.AddAccessField(dataField)
			Next
			For Each sview In Me.DataNodeView.GetAttachedSelectionListViews()
				sview.AddSelectionField(dataField)
			Next
		End If
	End Sub
#Region "Database related methods"

	Public Sub CreateDBObjects(options As DBCreationOptions)
		For Each df In DataFieldViews
			df.CreateColumnObjects(options)
		Next
	End Sub

	Public Sub VerifyDBObjects()
		For Each df In DataFieldViews
			df.VerifyColumnObjects()
		Next
	End Sub

#End Region

End Class
