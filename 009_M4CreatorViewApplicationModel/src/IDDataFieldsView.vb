' Lists a data node's IDFields as DataFieldView children under the header "Parent M4ID Fields".
' The list is kept in step with the node through a CollectionChanged handler that adds views for
' new fields and removes views for removed ones. Removing a view also deletes the access field
' views attached to its field, when an application model view is present. The database methods
' pass the request on to every listed field view.
Imports GALNOTIA.ApplicationModel
Imports System.Collections.Specialized
Imports System.Collections.ObjectModel
Public Class IDDataFieldsView
	Inherits AppModelNodeView

	Private _dataFieldViews As ObservableCollection(Of DataFieldView)

	Public Property DataNode As DataNode

	Public Property DataNodeView As DataNodeView

	Public Sub New(dataNodeView As DataNodeView)
		MyBase.New(dataNodeView.DataNode)
		Me.DataNodeView = dataNodeView
		Me.DataNode = dataNodeView.DataNode
		AddDataFields(dataNodeView.DataNode)
		' The handler is attached after the initial views are built, so the existing fields are
		' not added twice.
		AddHandler dataNodeView.DataNode.IDFields.CollectionChanged, AddressOf OnIDFieldsCollectionChanged
	End Sub

	Private Sub OnIDFieldsCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
		If e.NewItems IsNot Nothing Then
			' The items are cast to IDDataField, so the collection must hold only that type.
			For Each newField As IDDataField In e.NewItems
				AddDataField(newField)
			Next
		End If

		' In a replace event the new views are added before the old ones are removed.
		If e.OldItems IsNot Nothing Then
			For Each oldField As IDDataField In e.OldItems
				RemoveDataField(oldField)
			Next
		End If
	End Sub

	Public Overrides ReadOnly Property Header As String
		Get
			Return "Parent M4ID Fields"
		End Get
	End Property

	Public ReadOnly Property DataFieldViews As ObservableCollection(Of DataFieldView)
		Get
			If _dataFieldViews Is Nothing Then _dataFieldViews = New ObservableCollection(Of DataFieldView)
			Return _dataFieldViews
		End Get
	End Property

	Private Sub AddDataFields(node As DataNode)
		For Each field In node.IDFields
			AddDataField(field)
		Next
	End Sub

	Private Sub AddDataField(dataField As DataField)
		Dim dataFieldView = New DataFieldView(dataField)
		DataFieldViews.Add(dataFieldView)
		Me.Items.Add(dataFieldView)
	End Sub

	Private Sub RemoveDataField(dataField As DataField)
		Dim removeFields As New List(Of DataFieldView)

		' Matching is by reference, and the loop stops at the first match, so at most one view is
		' removed for each call.
		For Each dataFieldView In DataFieldViews
			If dataFieldView.DataField Is dataField Then
				removeFields.Add(dataFieldView)
				Exit For
			End If
		Next

		' Attached access views are deleted first, while the view still holds its field, and then
		' the view is removed and deleted.
		For Each removeField In removeFields
			DeleteAttachedAccessIDFields(removeField)
			DataFieldViews.Remove(removeField)
			removeField.Delete()
		Next

	End Sub

	Private Sub DeleteAttachedAccessIDFields([field] As DataFieldView)
		If AppModelView Is Nothing Then Return
		Dim accessFieldViews = AppModelView.AccessModelView.GetAttachedAccessFieldViews([field].DataField)
		For Each accessFieldView In accessFieldViews
			accessFieldView.Delete()
		Next
	End Sub

#Region "Database Related Methods"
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
