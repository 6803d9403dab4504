' Shows a data node's StandardFields as DataFieldView children under the header "Standard Fields".
' The views are built once in the constructor and are not updated later. The database methods pass
' the request on to every view in order.
Imports GALNOTIA.ApplicationModel

Public Class StandardDataFieldsView
	Inherits AppModelNodeView

	Private _dataFieldViews As List(Of DataFieldView)

	Public Property DataNode As DataNode

	Public Sub New(dataNode As DataNode)
		MyBase.New(dataNode)
		If dataNode Is Nothing Then Throw New ArgumentNullException(NameOf(dataNode))
		Me.DataNode = dataNode
		AddStandardFields(dataNode)
	End Sub

	Public Overrides ReadOnly Property Header As String
		Get
			Return "Standard Fields"
		End Get
	End Property

	Public ReadOnly Property DataFieldViews As List(Of DataFieldView)
		Get
			If _dataFieldViews Is Nothing Then _dataFieldViews = New List(Of DataFieldView)
			Return _dataFieldViews
		End Get
	End Property

	''' <summary>
	''' Each standard field gets one view, in node order, added to both DataFieldViews and Items.
	''' </summary>
	Private Sub AddStandardFields(dataNode As DataNode)
		Dim dataFieldView As DataFieldView
		For Each sf In dataNode.StandardFields
			dataFieldView = New DataFieldView(sf)
			DataFieldViews.Add(dataFieldView)
			Me.Items.Add(dataFieldView)
		Next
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
