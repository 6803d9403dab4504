' Two observable, data-contract-serializable collections, one of access nodes and one of access
' root nodes, each with a default indexer that scans the items in order and returns the first
' whose AccessKey equals the given key, or Nothing if none does.
Imports System.Collections.ObjectModel
Imports System.Runtime.Serialization

Namespace ApplicationModel

	<CollectionDataContract>
	Public Class AccessNodes
		Inherits ObservableCollection(Of AccessNode)

#Region "Accesors"

		' Access by name
		Default Public Overloads ReadOnly Property Node(ByVal accessKey As String) As AccessNode
			Get
				Dim item As AccessNode
				For Each item In Me
					If item.AccessKey = accessKey Then
						Return item
					End If
				Next
				Return Nothing
			End Get
		End Property

#End Region

	End Class

	<CollectionDataContract>
	Public Class AccessRootNodes
		Inherits ObservableCollection(Of AccessRootNode)

#Region "Accesors"

		' Access by name
		Default Public Overloads ReadOnly Property Node(ByVal accessKey As String) As AccessNode
			Get
				Dim item As AccessRootNode
				For Each item In Me
					If item.AccessKey = accessKey Then
						Return item
					End If
				Next
				Return Nothing
			End Get
		End Property

#End Region

	End Class
End Namespace
