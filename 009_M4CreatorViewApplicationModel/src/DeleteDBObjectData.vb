Public Class DeleteDBObjectData
	Private _ObjectsToDelete As List(Of String)
	Private _AttachedItems As List(Of String)

	Public Property ObjectType As DeleteDBObjectType
	''' <summary>
	''' Never returns Nothing. A list is created on first read, even after Nothing was assigned.
	''' </summary>
	Public Property ObjectsToDelete As List(Of String)
		Get
			If _ObjectsToDelete Is Nothing Then _ObjectsToDelete = New List(Of String)
			Return _ObjectsToDelete
		End Get
		Set(value As List(Of String))
			_ObjectsToDelete = value
		End Set
	End Property

	''' <summary>
	''' Created on first read like ObjectsToDelete.
	''' </summary>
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
