' AccessModel is the application model item that holds the default permission for each process
' type, the tree of per-node access settings, and the default export adapter and search reader
' definitions. ProcessPermission maps a ProcessType to the matching root permission and returns
' its HasPermission result. The seven root permission getters create their object on first read,
' so they never hand back Nothing. The node collection is watched through WithEvents, so nodes
' that are added or removed have their AccessModel back-reference set or cleared. The export
' adapter and search reader each pair a public, lazily created property with a private serialized
' property that drops empty definitions, and both forward nested property changes under a prefixed
' name.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes
Imports GALNOTIA.ExportAdapter

Namespace ApplicationModel

	''' <summary>
	''' Represents the model for access to database nodes.
	''' The access model holds an AccessModelNodes collection with
	''' the same node structure as the data model. In the access
	''' model the user can assign permission for access to nodes via
	''' a user interface.
	''' </summary>
	<DataContract>
	Public Class AccessModel
		Inherits AppModelItem

		''' <summary>
		''' Passes the owning AppModel to the base item, then sets the display title and marks the
		''' item as mandatory.
		''' </summary>
		Public Sub New(appModel As AppModel)
			MyBase.New(appModel)
			Me.Title = "Access Model"
			Me.IsMandatory = True
		End Sub

#Region "New properties"

		''' <summary>
		''' With EmitDefaultValue False, a False value is left out of the stored data and reads back
		''' as the field's default, False.
		''' </summary>
		Private _WriteEmptyRecords As Boolean
		<DataMember(EmitDefaultValue:=False)>
		<Category("AccessModel")>
		<Browsable(True)>
		<Description("Set to true to write records without field values to DB.")>
		Public Property WriteEmptyRecords() As Boolean
			Get
				Return Me._WriteEmptyRecords
			End Get
			Set(ByVal values As Boolean)
				Me._WriteEmptyRecords = values
				Me.RaisePropertyChanged("WriteEmptyRecords")
			End Set
		End Property

		Private _CacheListImages As Boolean
		<DataMember(EmitDefaultValue:=False)>
		<Category("AccessModel")>
		<Browsable(True)>
		<Description("Set to true to cache images for result and selection lists in memory.")>
		Public Property CacheListImages() As Boolean
			Get
				Return Me._CacheListImages
			End Get
			Set(ByVal values As Boolean)
				Me._CacheListImages = values
				Me.RaisePropertyChanged("CacheListImages")
			End Set
		End Property

#End Region

		''' <summary>
		''' Looks up the root permission for the process and returns its answer; for example
		''' ProcessType.Delete reads DeletePermission, which is created with ProcessType.Delete on
		''' first access. Any value outside the seven listed cases throws rather than falling back
		''' to a default.
		''' </summary>
		Public Function ProcessPermission(ByVal process As ProcessType) As Boolean
			Select Case process
				Case ProcessType.Read
					Return ReadPermission.HasPermission
				Case ProcessType.Add
					Return AddPermission.HasPermission
				Case ProcessType.Delete
					Return DeletePermission.HasPermission
				Case ProcessType.Export
					Return ExportPermission.HasPermission
				Case ProcessType.History
					Return HistoryPermission.HasPermission
				Case ProcessType.Search
					Return SearchPermission.HasPermission
				Case ProcessType.Write
					Return WritePermission.HasPermission
				Case Else
					Throw New Exception("AccessModel.ProcessPermission: Unexpected ProcessType " & process.ToString)
			End Select
		End Function

#Region "Default Permissions"

		' Root permissions are only used when no permission can be found in AccessModelNodes

		Private _ReadPermission As RootPermission
		<DataMember>
		<Category("Permissions")>
		<Description("Default permission for reading. Applies, if no other permissions are found.")>
		<Browsable(True)>
		<ExpandableObject()>
		Public Property ReadPermission() As RootPermission
			Get
				' Created on demand and bound to this model and ProcessType.Read, so even after
				' Nothing is assigned the next read gives a fresh default. Because the serializer
				' reads this getter, a default permission is written even when none was ever set.
				If _ReadPermission Is Nothing Then
					_ReadPermission = New RootPermission(Me, ProcessType.Read)
				End If
				Return _ReadPermission
			End Get
			Set(ByVal values As RootPermission)
				_ReadPermission = values
				Me.RaisePropertyChanged("ReadPermission")
			End Set
		End Property

		Private _WritePermission As RootPermission
		<DataMember>
		<Category("Permissions")>
		<Description("Default permission for writing. Applies, if no other permissions are found.")>
		<Browsable(True)>
		<ExpandableObject()>
		Public Property WritePermission() As RootPermission
			Get
				' Same lazy pattern as ReadPermission, bound to ProcessType.Write; the remaining
				' permission properties below follow it with their own ProcessType.
				If _WritePermission Is Nothing Then
					_WritePermission = New RootPermission(Me, ProcessType.Write)
				End If
				Return _WritePermission
			End Get
			Set(ByVal values As RootPermission)
				Me._WritePermission = values
				Me.RaisePropertyChanged("WritePermission")
			End Set
		End Property

		Private _AddPermission As RootPermission
		<DataMember>
		<Category("Permissions")>
		<Description("Default permission for adding records. Applies, if no other permissions are found.")>
		<Browsable(True)>
		<ExpandableObject()>
		Public Property AddPermission() As RootPermission
			Get
				If _AddPermission Is Nothing Then
					_AddPermission = New RootPermission(Me, ProcessType.Add)
				End If
				Return _AddPermission
			End Get
			Set(ByVal values As RootPermission)
				Me._AddPermission = values
				Me.RaisePropertyChanged("AddPermission")
			End Set
		End Property

		Private _HistoryPermission As RootPermission
		<DataMember>
		<Category("Permissions")>
		<Description("Default permission for reading history. Applies, if no other permissions are found.")>
		<Browsable(True)>
		<ExpandableObject()>
		Public Property HistoryPermission() As RootPermission
			Get
				If _HistoryPermission Is Nothing Then
					_HistoryPermission = New RootPermission(Me, ProcessType.History)
				End If
				Return _HistoryPermission
			End Get
			Set(ByVal values As RootPermission)
				Me._HistoryPermission = values
				Me.RaisePropertyChanged("HistoryPermission")
			End Set
		End Property

		Private _ExportPermission As RootPermission
		<DataMember()>
		<Category("Permissions")>
		<Description("Default permission for exporting. Applies, if no other permissions are found.")>
		<Browsable(True)>
		<ExpandableObject()>
		Public Property ExportPermission As RootPermission
			Get
				If _ExportPermission Is Nothing Then
					_ExportPermission = New RootPermission(Me, ProcessType.Export)
				End If
				Return _ExportPermission
			End Get
			Set
				Me._ExportPermission = Value
				Me.RaisePropertyChanged("ExportPermission")
			End Set
		End Property

		Private _DeletePermission As RootPermission
		<DataMember()>
		<Category("Permissions")>
		<Description("Default permission for deleting records. Applies, if no other permissions are found.")>
		<Browsable(True)>
		<ExpandableObject()>
		Public Property DeletePermission As RootPermission
			Get
				If _DeletePermission Is Nothing Then
					_DeletePermission = New RootPermission(Me, ProcessType.Delete)
				End If
				Return _DeletePermission
			End Get
			Set
				Me._DeletePermission = Value
				Me.RaisePropertyChanged("DeletePermission")
			End Set
		End Property

		Private _SearchPermission As RootPermission
		<DataMember()>
		<Category("Permissions")>
		<Description("Default permission for searching records. Applies, if no other permissions are found.")>
		<Browsable(True)>
		<ExpandableObject()>
		Public Property SearchPermission As RootPermission
			Get
				If _SearchPermission Is Nothing Then
					_SearchPermission = New RootPermission(Me, ProcessType.Search)
				End If
				Return _SearchPermission
			End Get
			Set
				Me._SearchPermission = Value
				Me.RaisePropertyChanged("SearchPermission")
			End Set
		End Property

#End Region

#Region "AccessModelNodes"

		''' <summary>
		''' WithEvents makes the CollectionChanged handler follow whichever collection is currently
		''' assigned; assigning through the setter unhooks the old instance.
		''' </summary>
		Private WithEvents _AccessModelNodes As AccessModelNodes
		<DataMember()>
		<Browsable(False)>
		Public Property AccessModelNodes() As AccessModelNodes
			Get
				If _AccessModelNodes Is Nothing Then
					_AccessModelNodes = New AccessModelNodes
				End If
				Return _AccessModelNodes
			End Get
			Set(ByVal values As AccessModelNodes)
				' Nothing is rejected, so an empty AccessModelNodes must be passed to clear the
				' tree.
				If values Is Nothing Then
					Throw New ArgumentNullException("value")
				End If
				_AccessModelNodes = values
				Dim modelNode As AccessModelNode
				' Nodes already in the assigned collection raise no CollectionChanged, so each one
				' is pointed back at this model here; later adds and removes are covered by the
				' handler below.
				Using enumerator = _AccessModelNodes.GetEnumerator
					While enumerator.MoveNext
						modelNode = enumerator.Current
						modelNode.AccessModel = Me
					End While
				End Using
			End Set
		End Property

		''' <summary>
		''' Keeps each node's back-reference in step with membership. Removed items are cleared
		''' before added items are set, so a Replace or Move that lists the same node in both lists
		''' ends with it pointing at this model. A Reset, as raised by Clear, lists no items, so no
		''' back-reference changes and only the PropertyChanged is raised.
		''' </summary>
		Private Sub _AccessModelNodes_CollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _AccessModelNodes.CollectionChanged
			If Not e.OldItems Is Nothing Then
				Dim modelNode As AccessModelNode
				For Each modelNode In e.OldItems
					modelNode.AccessModel = Nothing
				Next
			End If
			If Not e.NewItems Is Nothing Then
				Dim modelNode As AccessModelNode
				For Each modelNode In e.NewItems
					modelNode.AccessModel = Me
				Next
			End If
			Me.RaisePropertyChanged("AccessModelNodes")
		End Sub

		''' <summary>
		''' The null check comes first because the node's Title is read to supply the default title.
		''' </summary>
		Public Function AddNewModelNode(ByVal dataRootNode As DataRootNode) As AccessModelNode
			If dataRootNode Is Nothing Then
				Throw New ArgumentNullException("dataRootNode")
			End If
			Return Me.AddNewModelNode(dataRootNode, dataRootNode.Title)
		End Function

		''' <summary>
		''' The new node is built against this model and the data root node; adding it fires
		''' CollectionChanged, which sets AccessModel again and raises PropertyChanged for
		''' AccessModelNodes.
		''' </summary>
		Public Function AddNewModelNode(ByVal dataRootNode As DataRootNode, ByVal title As String) As AccessModelNode
			Dim modelNode As New AccessModelNode(Me, dataRootNode)
			modelNode.Title = title
			Me.AccessModelNodes.Add(modelNode)
			Return modelNode
		End Function

#End Region

#Region "Default ExportAdapter and ExportReader"

		''' <summary>
		''' One field backs both the serialized ExportAdapterData and the public ExportAdapter, and
		''' WithEvents forwards its PropertyChanged.
		''' </summary>
		Private WithEvents _ExportAdapter As ClassDefinition
		<Browsable(False)>
		<DataMember(EmitDefaultValue:=False)>
		Private Property ExportAdapterData() As ClassDefinition
			Get
				' An absent or empty definition is returned as Nothing, which EmitDefaultValue
				' False then keeps out of the stored data.
				If _ExportAdapter Is Nothing OrElse _ExportAdapter.IsEmpty Then
					Return Nothing
				End If
				Return _ExportAdapter
			End Get
			Set(ByVal value As ClassDefinition)
				_ExportAdapter = value
				If Not value Is Nothing Then
					' Re-applies the required interface to any assigned definition, so loaded data
					' is held to IExportAdapter too; the change is reported under the public name
					' ExportAdapter.
					_ExportAdapter.RequiredTypeData = GetType(GALNOTIA.ExportAdapter.IExportAdapter)
				End If
				Me.RaisePropertyChanged("ExportAdapter")
			End Set
		End Property

		<Browsable(True)>
		<Category("AccessModel")>
		<Description("Default ExportAdapter for AccessModel. Exports data table or datasets. Must implement M4.ExportAdapter.IExportAdapter.")>
		<ExpandableObject()>
		<IgnoreDataMember()>
		Public ReadOnly Property ExportAdapter As ClassDefinition
			Get
				' Created on demand with the name ExportAdapter and this model as owner, so the
				' property grid always has an object to expand.
				If _ExportAdapter Is Nothing Then
					_ExportAdapter = New ClassDefinition("ExportAdapter", Me)
					_ExportAdapter.RequiredTypeData = GetType(GALNOTIA.ExportAdapter.IExportAdapter)
				End If
				Return _ExportAdapter
			End Get
		End Property

		''' <summary>
		''' Passes the original sender and prefixes the name, so a change to a property X of the
		''' definition is raised as ExportAdapter.X.
		''' </summary>
		Private Sub OnExportAdapterPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _ExportAdapter.PropertyChanged
			Me.RaisePropertyChanged(sender, "ExportAdapter." & e.PropertyName)
		End Sub

		''' <summary>
		''' Mirrors the export adapter pair for the default search reader, requiring ISearchReader
		''' instead of IExportAdapter.
		''' </summary>
		Private WithEvents _SearchReader As ClassDefinition
		<Browsable(False)>
		<DataMember(EmitDefaultValue:=False)>
		Private Property SearchReaderData() As ClassDefinition
			Get
				If _SearchReader Is Nothing OrElse _SearchReader.IsEmpty Then
					Return Nothing
				End If
				Return _SearchReader
			End Get
			Set(ByVal value As ClassDefinition)
				_SearchReader = value
				If Not value Is Nothing Then
					_SearchReader.RequiredTypeData = GetType(GALNOTIA.DataAdapter.ISearchReader)
				End If
				Me.RaisePropertyChanged("SearchReader")
			End Set
		End Property

		<Browsable(True)>
		<Category("AccessModel")>
		<Description("Default SearchReader for AccessModel. Reads data tables based on a Search object. Must implement M4.DataAdapter.ISearchReader.")>
		<ExpandableObject()>
		<IgnoreDataMember()>
		Public ReadOnly Property SearchReader As ClassDefinition
			Get
				If _SearchReader Is Nothing Then
					_SearchReader = New ClassDefinition("SearchReader", Me)
					_SearchReader.RequiredTypeData = GetType(GALNOTIA.DataAdapter.ISearchReader)
				End If
				Return _SearchReader
			End Get
		End Property

		''' <summary>
		''' A change to a property X of the reader definition is raised as SearchReader.X.
		''' </summary>
		Private Sub OnSearchReaderPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _SearchReader.PropertyChanged
			Me.RaisePropertyChanged(sender, "SearchReader." & e.PropertyName)
		End Sub

#End Region

	End Class

End Namespace
