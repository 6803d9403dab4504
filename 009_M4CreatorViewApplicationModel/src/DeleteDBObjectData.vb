''' <summary>
''' Holds the data for a delete dialog: whether tables or columns are being removed, the object
''' names to delete, and the related items affected. Both list getters create an empty list on first
''' read, so a reader gets a list even after Nothing was set. The enums give the object kinds and
''' the three dialog outcomes. A dialog implementing the interface receives this data and returns an
''' outcome, exposing display strings and a DropDBObject flag.
''' </summary>
Public Class DeleteDBObjectData
	Private _ObjectsToDelete As List(Of String)
	Private _AttachedItems As List(Of String)

	Public Property ObjectType As DeleteDBObjectType
	Public Property ObjectsToDelete As List(Of String)
		Get
			If _ObjectsToDelete Is Nothing Then _ObjectsToDelete = New List(Of String)
			Return _ObjectsToDelete
		End Get
		Set(value As List(Of String))
			_ObjectsToDelete = value
		End Set
	End Property

	Public Property AttachedItems As List(Of String)
		Get
			If _AttachedItems Is Nothing Then _AttachedItems = New List(Of String)
			Return _AttachedItems
		End Get
		Set(value As List(Of String))
			_AttachedItems = value
		End Set
	End Property


End Class

Public Enum DeleteDBObjectType
    Table
    Column
End Enum

Public Enum DeleteDBObjectDialogResult
    DeleteAndDrop
    DeleteOnly
    Cancel
End Enum

Public Interface IDeleteDBObjectDialog
    Function ShowDialog(deleteDBObjectData As DeleteDBObjectData) As DeleteDBObjectDialogResult
    Property DeleteDBObjectData As DeleteDBObjectData
    ReadOnly Property HasAttachedItems As Boolean
    ReadOnly Property AttachedItems As String
    ReadOnly Property DeleteItems As String
    ReadOnly Property DialogHeader As String
    ReadOnly Property ObjectsToDeleteGroupHeader As String
    ReadOnly Property DropHeader As String
    ReadOnly Property RemoveOnlyHeader As String
    ReadOnly Property WarningMessage As String
    ReadOnly Property ToDeleteItems As String
    Property DropDBObject As Boolean
End Interface
