' Models one table of the application's data model as a tree node. It holds the user-defined
' columns, a per-node copy of the shared standard columns, the GUID identifier columns that link
' it to its parent nodes, and child nodes that form the table hierarchy. Settings such as history
' writing, editing outside M4, foreign key rules and the DB definition are stored as three-state
' or optional values; when undefined, they are resolved by asking ParentNode in turn. Collection
' change handlers point new fields, ID fields and children back at this node, and a ParentNode
' change adds or removes the matching ID field, which drops its identifier objects through the DB
' adapter. Serialization goes through private surrogate properties that omit empty values, and
' Intro must run, from the constructor or OnDeserialized, before TableName changes are announced.
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports GALNOTIA.Tools
Imports GALNOTIA.Types

Namespace ApplicationModel

    ''' <summary> DataNode inherits from DataModelItem </summary>
    <DataContract>
    Public Class DataNode
        Inherits DataModelItem

        ''' <summary> Overloaded constructor sets DBStatus.Added status to itself as well to status for the content of standard fields. </summary>
        Public Sub New(parentNode As DataNode)
            MyBase.New(parentNode)
            ' A new node starts as Added in both the main and the history status; Intro then binds
            ' the standard fields and switches on TableName notifications.
            StatusMain.SetStatus(DBStatus.Added)
            StatusHistory.SetStatus(DBStatus.Added)
            Intro()
        End Sub

        ''' <summary>
        ''' The data contract serializer does not run the constructor, so after the object graph is
        ''' read the parent links of fields, ID fields and children are restored here, and Intro
        ''' then rebinds the standard fields and sets loaded.
        ''' </summary>
        <OnDeserialized()>
        Private Sub OnDeserialized(context As StreamingContext)
            For Each field In Me.Fields
                field.ParentNode = Me
            Next

            For Each IDField In Me.IDFields
                IDField.ParentNode = Me
            Next

            For Each Node In Me.ChildNodes
                Node.ParentNode = Me
            Next

            Intro()
        End Sub

        ''' <summary>
        ''' For each standard field, a stored status with the same Guid wins, so a deserialized node
        ''' gets back the per-field main and history status; a field without an entry gets one added
        ''' from its current state. Because StandardFields is built on first access, this loop is
        ''' also where the per-node copies are created.
        ''' </summary>
        Private Sub Intro()
            ' Set ParentNode and populate owner of all standard fields for this node.
            For Each standardField As StandardDataField In Me.StandardFields

                ' Populate DB status
                If StandardFieldsStatus.ContainsStatus(standardField.Guid) Then
                    standardField.StatusMain = StandardFieldsStatus(standardField.Guid).DBStatusMain
                    standardField.StatusHistory = StandardFieldsStatus(standardField.Guid).DBStatusHistory
                Else
                    StandardFieldsStatus.AddStatus(standardField)
                End If

                standardField.ParentNode = Me
            Next

            ' Only from here on does the TableName setter raise notifications, so assignments made
            ' earlier, such as those by the serializer, do not reach DataNode_PropertyChanged and
            ' do not turn the status into Changed.
            loaded = True
        End Sub

        ''' <summary>
        ''' False until Intro has run once for this instance; it gates the notifications in the
        ''' TableName setter.
        ''' </summary>
        Private loaded As Boolean

#Region "Properties"

        ''' <summary>
        ''' Appends TableName and then recurses depth-first into ChildNodes, adding to the caller's
        ''' list rather than building a new one. For Orders with children Lines (which has child
        ''' Notes) and Payments, the list gains Orders, Lines, Notes, Payments in that order. A
        ''' Nothing list throws ArgumentNullException before anything is added.
        ''' </summary>
        Public Sub AddTableNames(tableNames As List(Of String))
            If tableNames Is Nothing Then Throw New ArgumentNullException("tableNames")
            tableNames.Add(TableName)

            For Each child In ChildNodes
                child.AddTableNames(tableNames)
            Next
        End Sub

        Private _IsAppModelNode As Boolean

        ''' <summary>
        ''' Because of EmitDefaultValue:=False, a False value is left out of the serialized output
        ''' and reads back as False.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False)>
        <Browsable(False)>
        Public Property IsAppModelNode As Boolean
            Get
                Return _IsAppModelNode
            End Get
            Set(value As Boolean)
                _IsAppModelNode = value
            End Set
        End Property

#Region "Naming"

        Private _CustomKey As String

        ''' <summary>
        ''' The setter raises a change for Key, the derived property, rather than for CustomKey
        ''' itself.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False)>
        <Browsable(True)>
        <Category("DataNode")>
        <Description("Custom key for node. Default key is table name.")>
        Public Property CustomKey As String
            Get
                Return _CustomKey
            End Get

            Set(value As String)
                _CustomKey = value
                RaisePropertyChanged("Key")
            End Set
        End Property

        <IgnoreDataMember>
        <Browsable(True)>
        <[ReadOnly](True)>
        <Category("DataNode")>
        <Description("Key for node. Returns defined CustomKey or TableName.")>
        Public ReadOnly Property Key As String
            Get
                ' VB string comparison treats Nothing as equal to "", so both an unset and an
                ' empty CustomKey fall back to TableName.
                If CustomKey = "" Then
                    Return TableName
                Else
                    Return CustomKey
                End If
            End Get
        End Property

        <Browsable(False)>
        <IgnoreDataMember>
        Public Overrides ReadOnly Property Header As String
            Get
                ' Uses the same Nothing-or-empty fallback as Key: the base Title when set,
                ' otherwise the table name.
                If Title <> "" Then
                    Return Title
                Else
                    Return TableName
                End If
            End Get
        End Property

        Private _SingularTitle As String

        <DataMember(EmitDefaultValue:=False)>
        <Browsable(True)>
        <Category("DataNode")>
        <Description("Title is used for labels.")>
        Public Property SingularTitle As String
            Get
                Return _SingularTitle
            End Get

            Set(value As String)
                ' The equality test skips validation and notifications when the value is
                ' unchanged; under VB comparison, assigning "" to an unset title also counts as
                ' unchanged.
                If _SingularTitle <> value Then
                    StringProperties.Validate(value, 0, 0, False, False)
                    _SingularTitle = value
                    RaisePropertyChanged("SingularTitle")
                    ' SingularHeader is derived from SingularTitle, so its listeners are notified
                    ' as well.
                    RaisePropertyChanged("SingularHeader")
                End If
            End Set
        End Property

        <Browsable(False)>
        <IgnoreDataMember>
        Public ReadOnly Property SingularHeader() As String
            Get
                If SingularTitle <> "" Then
                    Return SingularTitle
                Else
                    Return TableName
                End If
            End Get
        End Property

#End Region

#Region "DataNodeType"

        ''' <summary>
        ''' The backing value is nullable so that an unset type is omitted from the serialized
        ''' output and reads back as Nothing.
        ''' </summary>
        Private _DataNodeTypeData As Nullable(Of DataNodeType)

        <DataMember(EmitDefaultValue:=False)>
        <Browsable(False)>
        Private Property DataNodeTypeData As Nullable(Of DataNodeType)
            Get
                Return _DataNodeTypeData
            End Get

            Set(value As Nullable(Of DataNodeType))
                _DataNodeTypeData = value
            End Set
        End Property

        <IgnoreDataMember>
        <Browsable(True)>
        <Category("DataNode")>
        <Description("Indicates type of node. If DataNodeType is DataNodeType.M4Node, all standard fields will be created beside the defined ones.")>
        Public Property DataNodeType As DataNodeType
            Get
                ' With no stored value the node counts as M4Node, so nodes that never set a type
                ' have their standard fields included by FieldNames, ContainsField and GetField.
                ' Explicitly setting M4Node stores a value that is then serialized.
                If _DataNodeTypeData.HasValue Then
                    Return _DataNodeTypeData.Value
                Else
                    Return DataNodeType.M4Node
                End If
            End Get

            Set(value As DataNodeType)
                _DataNodeTypeData = value
                RaisePropertyChanged("DataNodeType")
            End Set
        End Property

#End Region

        Private Sub DataNode_PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles Me.PropertyChanged
            If e.PropertyName = "TableName" OrElse _
               e.PropertyName = "CustomDBAuthentication" Then
                ' A node whose status is Undefined is left untouched. Any other status, including
                ' Added, becomes Changed on the node and on every entry of Fields, both main and
                ' history. ID fields and standard fields keep their own status. For example,
                ' renaming the table of a node with a defined status marks all its regular columns
                ' as Changed.
                If StatusMain.Status <> DBStatus.Undefined Then
                    StatusMain.SetStatus(DBStatus.Changed)
                    StatusHistory.SetStatus(DBStatus.Changed)

                    For Each field As DataField In Fields
                        field.StatusMain.SetStatus(DBStatus.Changed)
                        field.StatusHistory.SetStatus(DBStatus.Changed)
                    Next
                End If
            End If
        End Sub

#Region "Fields, StandardFields & IDFields"

        Private _IsFixedFieldCollection As Boolean

        <DataMember(EmitDefaultValue:=False)>
        <Category("DataNode")>
        <Browsable(False)>
        Public Property IsFixedFieldCollection As Boolean
            Get
                Return _IsFixedFieldCollection
            End Get

            Set(value As Boolean)
                _IsFixedFieldCollection = value
            End Set
        End Property

        ''' <summary>
        ''' WithEvents ties OnFieldsCollectionChanged to whichever collection is currently assigned,
        ''' so a collection assigned through the setter, including by the serializer, gets the
        ''' handler and the old one loses it.
        ''' </summary>
        Private WithEvents _Fields As ObservableCollection(Of DataField)

        <DataMember()>
        <Category("DataNode")>
        <Browsable(False)>
        Public Property Fields As ObservableCollection(Of DataField)
            Get
                ' The collection is created on first access, so callers never receive Nothing even
                ' when no Fields were deserialized.
                If _Fields Is Nothing Then
                    _Fields = New ObservableCollection(Of DataField)
                End If

                Return _Fields
            End Get
            Set(value As ObservableCollection(Of DataField))
                _Fields = value
            End Set
        End Property

        Private Sub OnFieldsCollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _Fields.CollectionChanged
            ' A move only reorders items whose ParentNode is already set, so neither re-parenting
            ' nor a Fields notification is needed.
            If e.Action = Specialized.NotifyCollectionChangedAction.Move Then Exit Sub

            ' Only added items are re-parented; removed fields keep their ParentNode.
            If Not e.NewItems Is Nothing Then
                For Each dField As DataField In e.NewItems
                    dField.ParentNode = Me
                Next
            End If

            RaisePropertyChanged("Fields")
        End Sub

        ''' <summary>
        ''' The candidate name starts from "Column" and is checked only against the column names in
        ''' Fields; ID and standard field names are not passed to GetIndexedName.
        ''' </summary>
        Public Function AddNewField() As DataField
            Dim columnNames As New List(Of String)

            For Each existingField As DataField In Me.Fields
                columnNames.Add(existingField.ColumnName)
            Next

            Dim columnName As String = StringFunctions.GetIndexedName("Column", columnNames)
            Return AddNewField(columnName)
        End Function

        Public Function AddNewField(columnName As String) As DataField
            ' The field is built with this node as owner, defaults to string data and is marked
            ' Added for both tables. Adding it to Fields then runs OnFieldsCollectionChanged,
            ' which sets ParentNode again and raises a Fields change.
            Dim _dataField As New DataField(Me)
            _dataField.ColumnName = columnName
            _dataField.DataType = DataType.StringData
            _dataField.StatusMain.SetStatus(DBStatus.Added)
            _dataField.StatusHistory.SetStatus(DBStatus.Added)
            Fields.Add(_dataField)
            Return _dataField
        End Function

        <IgnoreDataMember>
        <Browsable(False)>
        Public ReadOnly Property StandardFields As List(Of StandardDataField)
            Get
                If _StandardFields Is Nothing Then
                    ' Each node gets its own copy from M4App.StandardDataFields on first use. The
                    ' copy itself is not serialized; only the statuses in StandardFieldsStatus
                    ' are, and Intro matches them back by Guid.
                    _StandardFields = M4App.StandardDataFields.GetStandardFieldsCopy(Me)
                End If

                Return _StandardFields
            End Get
        End Property
        Private _StandardFields As List(Of StandardDataField)

        Private _StandardFieldsStatus As StandardFieldsStatus
        <DataMember()>
        <Category("DataNode")>
        <Browsable(False)>
        Public Property StandardFieldsStatus As StandardFieldsStatus
            Get
                ' The status store is serialized and created on first access, so Intro can always
                ' query it, even for a node deserialized without one.
                If _StandardFieldsStatus Is Nothing Then
                    _StandardFieldsStatus = New StandardFieldsStatus
                End If

                Return _StandardFieldsStatus
            End Get
            Set(value As StandardFieldsStatus)
                _StandardFieldsStatus = value
            End Set
        End Property

        ''' <summary>
        ''' WithEvents moves OnIDFieldsCollectionChanged to any collection assigned to this
        ''' variable, including the one set through IDFieldsData during deserialization.
        ''' </summary>
        Private WithEvents _IDFields As ObservableCollection(Of IDDataField)

        <DataMember(EmitDefaultValue:=False)>
        <Browsable(False)>
        Private Property IDFieldsData As ObservableCollection(Of IDDataField)
            Get
                ' Returns Nothing for an empty collection so that EmitDefaultValue:=False leaves
                ' it out of the output; reading the data back assigns the collection to the
                ' backing field.
                If _IDFields Is Nothing OrElse _IDFields.Count = 0 Then Return Nothing
                Return _IDFields
            End Get
            Set(value As ObservableCollection(Of IDDataField))
                _IDFields = value
            End Set
        End Property

        <IgnoreDataMember>
        <Category("DataNode")>
        <Browsable(False)>
        Public ReadOnly Property IDFields As ObservableCollection(Of IDDataField)
            Get
                ' Created on first access, so AllFields, FieldNames and the lookup methods can
                ' enumerate it without a null check.
                If _IDFields Is Nothing Then
                    _IDFields = New ObservableCollection(Of IDDataField)
                End If

                Return _IDFields
            End Get
        End Property

        ''' <summary>
        ''' Get IDField collection for ParentNode.
        ''' </summary>
        Private Function GetIDFields() As ObservableCollection(Of IDDataField)
            Dim newIDFields As New ObservableCollection(Of IDDataField)

            ' This is foreign key of the foreign node
            If ParentNode IsNot Nothing Then
                AddIDField(ParentNode)

                Dim IDField As New IDDataField(Me, ParentNode)
                newIDFields.Add(IDField)
            End If

            Return newIDFields
        End Function

        Private Sub OnIDFieldsCollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _IDFields.CollectionChanged
            ' Body for new IDDataFields collection items
            If Not e.NewItems Is Nothing Then
                For Each IDField As IDDataField In e.NewItems
                    ' New ID fields are pointed at this node; the removal branch below depends on
                    ' that link.
                    IDField.ParentNode = Me
                Next
            End If

            ' Body for removed data fields collection items
            If Not e.OldItems Is Nothing Then
                ' Removing an ID field immediately drops its identifier objects in the database,
                ' using the adapter of the field's ParentNode. That is still this node, because
                ' removal never clears the link. RemoveIDField relies on this for cleanup when a
                ' parent link is dropped.
                For Each IDField As IDDataField In e.OldItems
                    IDField.ParentNode.DBAdapter.DropM4IdentifierObjects(New DBInterface.IDColumnData(IDField))
                Next
            End If

            RaisePropertyChanged("IDFields")
        End Sub

        ''' <summary> Returns all data fields under current data node, including IDFields, StandardFields and DataFields.</summary>
        <IgnoreDataMember>
        <Browsable(False)>
        Public ReadOnly Property AllFields As List(Of DataField)
            Get
                ' The order is ID fields, then standard fields, then regular fields. Unlike
                ' FieldNames, ContainsField and GetField, this list includes the standard fields
                ' whatever the DataNodeType is.
                Dim fld As New List(Of DataField)
                fld.AddRange(IDFields)
                fld.AddRange(StandardFields)
                fld.AddRange(Fields)
                Return fld
            End Get
        End Property

        Public Function FieldNames(history As Boolean) As List(Of String)
            ' Delegates with includeAutoIncrement False, so auto-increment columns are left out of
            ' the result.
            Return FieldNames(history, False)
        End Function

        ''' <summary> Returns list of field names, excluding AutoIncrement field or including all normal field if AutoIncrement field is included. </summary>
        Public Function FieldNames(history As Boolean, includeAutoIncrement As Boolean) As List(Of String)
            ' Names are collected as ID fields, then standard fields (only for M4Node), then
            ' regular fields, each filtered by the auto-increment flag. With includeAutoIncrement
            ' True, every column of those groups passes the first test.
            Dim fieldNamesList As New List(Of String)

            For Each field As IDDataField In IDFields
                If includeAutoIncrement OrElse field.DataType <> DataType.AutoIncrementData Then
                    fieldNamesList.Add(field.ColumnName)
                End If
            Next

            If DataNodeType = DataNodeType.M4Node Then
                For Each field As StandardDataField In StandardFields
                    If includeAutoIncrement OrElse field.DataType <> DataType.AutoIncrementData Then
                        ' Main-only standard fields are dropped when history is True, and
                        ' history-only ones when history is False; a standard field flagged for
                        ' neither appears in both lists.
                        If Not field.IsMainTableOnly OrElse Not history Then
                            If Not field.IsHistoryTableOnly OrElse history Then
                                fieldNamesList.Add(field.ColumnName)
                            End If
                        End If
                    End If
                Next
            End If

            For Each field As DataField In Me.Fields
                If includeAutoIncrement OrElse field.DataType <> DataType.AutoIncrementData Then
                    fieldNamesList.Add(field.ColumnName)
                End If
            Next

            Return fieldNamesList
        End Function

        ''' <summary> Checks whether field with defined columnName exists in data node. Returns true if the field is found.</summary>
        Public Function ContainsField(columnName As String) As Boolean
            ' The search order matches FieldNames: ID fields, then standard fields only for M4Node
            ' nodes, then regular fields, stopping at the first match.
            For Each field As IDDataField In Me.IDFields
                If field.ColumnName = columnName Then Return True
            Next

            If DataNodeType = DataNodeType.M4Node Then
                For Each field As StandardDataField In Me.StandardFields
                    If field.ColumnName = columnName Then Return True
                Next
            End If

            For Each field As DataField In Me.Fields
                If field.ColumnName = columnName Then Return True
            Next

            Return False
        End Function

        Public Function GetField(ByVal columnName As String) As DataField
            For Each field As IDDataField In Me.IDFields
                ' With the same search order as ContainsField, an ID field wins over a regular
                ' field with the same column name; the method returns Nothing when nothing
                ' matches.
                If field.ColumnName = columnName Then Return field
            Next

            If DataNodeType = DataNodeType.M4Node Then
                For Each field As StandardDataField In Me.StandardFields
                    If field.ColumnName = columnName Then Return field
                Next
            End If

            For Each field As DataField In Me.Fields
                If field.ColumnName = columnName Then Return field
            Next

            Return Nothing
        End Function

#End Region

#Region "Child nodes"

        Private _IsFixedChildNodeCollection As Boolean

        <DataMember(EmitDefaultValue:=False)>
        <Browsable(False)>
        Public Property IsFixedChildNodeCollection As Boolean
            Get
                Return _IsFixedChildNodeCollection
            End Get

            Set(value As Boolean)
                _IsFixedChildNodeCollection = value
            End Set
        End Property

        ''' <summary>
        ''' WithEvents attaches OnChildNodesCollectionChanged to the current children collection,
        ''' including one assigned by the serializer.
        ''' </summary>
        Private WithEvents _ChildNodes As ObservableCollection(Of DataNode)

        <DataMember()>
        <Category("DataNode")>
        <Browsable(False)>
        Public Property ChildNodes As ObservableCollection(Of DataNode)
            Get
                If _ChildNodes Is Nothing Then
                    _ChildNodes = New ObservableCollection(Of DataNode)
                End If

                Return _ChildNodes
            End Get
            Set(value As ObservableCollection(Of DataNode))
                _ChildNodes = value
            End Set
        End Property

        Private Sub OnChildNodesCollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _ChildNodes.CollectionChanged
            ' Body for new DataNode collection items
            If Not e.NewItems Is Nothing Then
                For Each newNode As DataNode In e.NewItems
                    ' Setting ParentNode links the child to this node; the child's
                    ' OnParentNodeChanged override is what updates its ParentNodes list and ID
                    ' fields when that link changes.
                    newNode.ParentNode = Me
                Next
            End If

            ' Body for removed DataNode collection items
            If Not e.OldItems Is Nothing Then
                For Each removedNode As DataNode In e.OldItems
                    ' The link is cleared only if it still points here, so a node already moved
                    ' under another parent keeps its new parent.
                    If removedNode.ParentNode Is Me Then
                        removedNode.ParentNode = Nothing
                    End If
                Next
            End If

            RaisePropertyChanged("ChildNodes")
        End Sub

        ''' <summary> Creates new node with default tableName as parameter. Returns node instance. Same as AddNewChildNode(M4App.AppSettings.DefaultTableName) with an indexed name. </summary>
        Public Function AddNewChildNode() As DataNode
            ' The default base name is indexed against the names returned by
            ' GetDataModel.GetTableNames, not just those of this node's children.
            Dim newTableName As String = StringFunctions.GetIndexedName(M4App.AppSettings.DefaultTableName, GetDataModel.GetTableNames)
            Return AddNewChildNode(newTableName)
        End Function

        ''' <summary> Creates new child node with defined tableName. Returns node instance.</summary>
        Public Function AddNewChildNode(tableName As String) As DataNode
            If tableName Is Nothing Then Throw New ArgumentNullException("tableName")
            Dim _dataNode As New DataNode(Me)
            ' Surrounding and inner spaces are removed: " Order Lines " becomes "OrderLines".
            _dataNode.TableName = tableName.Trim.Replace(" ", "")

            ' Added is applied again after TableName is set, because a TableName notification
            ' handled in DataNode_PropertyChanged turns any defined status into Changed.
            _dataNode.StatusMain.SetStatus(DBStatus.Added)
            _dataNode.StatusHistory.SetStatus(DBStatus.Added)
            ChildNodes.Add(_dataNode)
            Return _dataNode
        End Function

#End Region

#Region "WriteHistory & edit settings"

        ''' <summary>
        ''' Undefined by default, so a new node takes its history behaviour from its parent.
        ''' </summary>
        Private _WriteHistorySetting As ThreeStateType = ThreeStateType.Undefined

        <DataMember(EmitDefaultValue:=False)>
        <Browsable(True)>
        <Category("DataNode")>
        <Description("Can define value of WriteHistory. WriteHistory of ParentNode is used if undefined.")>
        Public Property WriteHistorySetting As ThreeStateType
            Get
                Return _WriteHistorySetting
            End Get

            Set(value As ThreeStateType)
                _WriteHistorySetting = value
                ' Notifies WriteHistory, the resolved value that depends on this setting.
                RaisePropertyChanged("WriteHistory")
            End Set
        End Property

        <IgnoreDataMember>
        <Browsable(True)>
        <Category("DataNode")>
        <Description("Checks history setting of this node and parent node.")>
        Public Overridable ReadOnly Property WriteHistory As Boolean
            Get
                ' Yes and No decide here; Undefined defers to ParentNode.WriteHistory, which may
                ' defer again. Example: with the grandparent set to Yes and both the parent and
                ' this node Undefined, the result is True after two hops. The property is
                ' Overridable, so a derived node type can supply the value itself.
                Select Case _WriteHistorySetting
                    Case ThreeStateType.Yes
                        Return True
                    Case ThreeStateType.No
                        Return False

                    Case Else
                        Return ParentNode.WriteHistory
                End Select
            End Get
        End Property

        Private _IsEditedOutsideM4Setting As ThreeStateType = ThreeStateType.Undefined

        <DataMember(EmitDefaultValue:=False)>
        <Browsable(True)>
        <Category("DataNode")>
        <Description("Set to Yes to use new GUID as default value for M4IDs. Existing null values will be updated with new GUIDs.")>
        Public Property IsEditedOutsideM4Setting As ThreeStateType
            Get
                Return _IsEditedOutsideM4Setting
            End Get
            Set(value As ThreeStateType)
                _IsEditedOutsideM4Setting = value
                RaisePropertyChanged("IsEditedOutsideM4Setting")
                ' Both the raw setting and the resolved IsEditedOutsideM4 value are announced,
                ' since the second one depends on the first.
                RaisePropertyChanged("IsEditedOutsideM4")
            End Set
        End Property

        <IgnoreDataMember>
        <Browsable(True)>
        <Category("DataNode")>
        <Description("If true, new GUID is used as default value for M4IDs. Existing null values will be updated with new GUIDs.")>
        <[ReadOnly](True)>
        Public Overridable ReadOnly Property IsEditedOutsideM4 As Boolean
            Get
                ' Resolves the same way as WriteHistory: Yes and No answer directly, and any other
                ' setting asks ParentNode.
                Select Case _IsEditedOutsideM4Setting
                    Case ThreeStateType.Yes
                        Return True
                    Case ThreeStateType.No
                        Return False

                    Case Else
                        Return ParentNode.IsEditedOutsideM4
                End Select
            End Get
        End Property

#End Region

#Region "ForeignKey Rules"

        ''' <summary>
        ''' Undefined by default, which makes ForeignKeyUpdateRule defer to the parent.
        ''' </summary>
        Private _ForeignKeyUpdateDefinition As ForeignKeyDefinition = ForeignKeyDefinition.Undefined

        <DataMember(EmitDefaultValue:=False)>
        <Browsable(True)>
        <Category("DataNode")>
        <Description("Value of ForeignKey update rule. ForeignKey update rule of ParentNode is used if undefined.")>
        Public Property ForeignKeyUpdateDefinition As ForeignKeyDefinition
            Get
                Return _ForeignKeyUpdateDefinition
            End Get
            Set(value As ForeignKeyDefinition)
                _ForeignKeyUpdateDefinition = value
                RaisePropertyChanged("ForeignKeyUpdateRule")
            End Set
        End Property

        <IgnoreDataMember>
        <Browsable(True)>
        <Category("DataNode")>
        <Description("Foreign key rule for updates. Inherits value from DataRootNode if not set. " & _
            "NOTE: Foreign keys are set on IDFields only. The data type of these fields is GUID. They can not be updated in M4 standard component and functions and " & _
            "usually there is no reason to do so. For this the ForeignKeyUpdateRule should be set to None, unless you plan for any reason to do updates on IDFields.")>
        Public Overridable ReadOnly Property ForeignKeyUpdateRule As ForeignKey
            Get
                ' Maps each defined ForeignKeyDefinition to the ForeignKey value of the same name;
                ' Undefined climbs to ParentNode until a node defines a rule or an override
                ' supplies one.
                Select Case _ForeignKeyUpdateDefinition
                    Case ForeignKeyDefinition.None
                        Return ForeignKey.None
                    Case ForeignKeyDefinition.Cascade
                        Return ForeignKey.Cascade
                    Case ForeignKeyDefinition.Restricted
                        Return ForeignKey.Restricted

                    Case Else
                        Return ParentNode.ForeignKeyUpdateRule
                End Select
            End Get
        End Property

        Private _ForeignKeyDeleteDefinition As ForeignKeyDefinition = ForeignKeyDefinition.Undefined

        <DataMember(EmitDefaultValue:=False)>
        <Browsable(True)>
        <Category("DataNode")>
        <Description("Can define value of ForeignKey delete rule. ForeignKey delete rule of ParentNode is used if undefined.")>
        Public Property ForeignKeyDeleteDefinition As ForeignKeyDefinition
            Get
                Return _ForeignKeyDeleteDefinition
            End Get
            Set(value As ForeignKeyDefinition)
                _ForeignKeyDeleteDefinition = value
                RaisePropertyChanged("ForeignKeyDeleteRule")
            End Set
        End Property

        <IgnoreDataMember>
        <Browsable(True)>
        <Category("DataNode")>
        <Description("Checks for defined ForeignKeyDeleteDefinition in this node and makes recursive call to parent nodes until defined ForeignKeyDeleteDefinition is found.")>
        Public Overridable ReadOnly Property ForeignKeyDeleteRule As ForeignKey
            Get
                ' Resolves like the update rule but from ForeignKeyDeleteDefinition, so update and
                ' delete rules can be inherited from different ancestors.
                Select Case _ForeignKeyDeleteDefinition
                    Case ForeignKeyDefinition.None
                        Return ForeignKey.None
                    Case ForeignKeyDefinition.Cascade
                        Return ForeignKey.Cascade
                    Case ForeignKeyDefinition.Restricted
                        Return ForeignKey.Restricted

                    Case Else
                        Return ParentNode.ForeignKeyDeleteRule
                End Select
            End Get
        End Property

#End Region

        Private _ParentNodes As List(Of DataNode)

        ' This property is serialized/deserialized - used for 1:N mapping management
        <DataMember(EmitDefaultValue:=False)>
        <Browsable(False)>
        Private Property ParentNodesData As List(Of DataNode)
            Get
                ' An empty list is returned as Nothing so that EmitDefaultValue:=False omits it
                ' from the output.
                If _ParentNodes Is Nothing OrElse _ParentNodes.Count = 0 Then Return Nothing
                Return _ParentNodes
            End Get

            Set(value As List(Of DataNode))
                _ParentNodes = value
            End Set
        End Property

        ''' <summary> List of parent data nodes for 1 to many mapping. </summary>
        <IgnoreDataMember>
        <Browsable(False)>
        <Category("DataNode")>
        Public ReadOnly Property ParentNodes As List(Of DataNode)
            Get
                ' Each entry has a matching ID field created by TryAddParentNode; edit this list
                ' only through TryAddParentNode and TryRemoveParentNode to keep the two in step.
                If _ParentNodes Is Nothing Then
                    _ParentNodes = New List(Of DataNode)
                End If

                Return _ParentNodes
            End Get
        End Property

        Protected Overrides Sub OnParentNodeChanged(oldNode As DataNode, newNode As DataNode)
            ' The old parent is detached first, which removes its ID field and drops the related
            ' DB objects, and the new one is then attached; either argument may be Nothing, which
            ' the Try methods ignore.
            TryRemoveParentNode(oldNode)
            TryAddParentNode(newNode)
        End Sub

        ''' <summary> Defined data node dataNode is added to parent nodes if not already defined. </summary>
        Public Function TryAddParentNode(dataNode As DataNode) As Boolean
            ' Returns False for Nothing or for a node that is already listed, so no duplicate ID
            ' field is created. Otherwise the node is recorded and an ID field is added, and the
            ' method returns True.
            If dataNode Is Nothing OrElse _
                ParentNodes.Contains(dataNode) Then Return False

            ParentNodes.Add(dataNode)
            AddIDField(dataNode)
            Return True
        End Function

        ''' <summary> Defined data node dataNode is removed from parent nodes if it is defined. </summary>
        Public Function TryRemoveParentNode(dataNode As DataNode) As Boolean
            If dataNode Is Nothing Then
                Return False
            ElseIf Not ParentNodes.Contains(dataNode) Then
                Return False
            End If

            ' The list entry is removed before the ID field; RemoveIDField then triggers the DB
            ' drop through the collection handler.
            ParentNodes.Remove(dataNode)
            RemoveIDField(dataNode)
            Return True
        End Function

        ''' <summary> Adds IDField for defined foreign node. </summary>
        Private Function AddIDField(foreignNode As DataNode) As IDDataField
            Dim IDField As New IDDataField(Me, foreignNode)
            ' The column name is the foreign table name plus "M4ID", taken at creation time: a
            ' parent table Orders gives the column OrdersM4ID, typed as GUID and marked Added.
            IDField.ColumnName = foreignNode.TableName & "M4ID"
            IDField.DataType = DataType.GUIDData
            IDField.StatusMain.SetStatus(DBStatus.Added)
            IDField.StatusHistory.SetStatus(DBStatus.Added)

            ' Adding to IDFields runs OnIDFieldsCollectionChanged, which sets the new field's
            ' ParentNode to this node.
            IDFields.Add(IDField)
            Return IDField
        End Function

        Private Function RemoveIDField(dataNode As DataNode) As Boolean
            Dim _IDField As IDDataField = Nothing
            ' The matching is by reference on ForeignNode, and only the first match is taken.
            For Each IDField In IDFields
                If IDField.ForeignNode Is dataNode Then
                    _IDField = IDField
                    Exit For
                End If
            Next

            If _IDField Is Nothing Then
                Return False
            Else
                ' Removal fires OnIDFieldsCollectionChanged, which drops the identifier objects
                ' for this field through the DB adapter.
                IDFields.Remove(_IDField)
                Return True
            End If
        End Function

        <IgnoreDataMember>
        <Browsable(True)>
        <[ReadOnly](True)>
        <Category("DataNode")>
        <Description("DB definition used for this data Node. DBDefinition of DBDefinitionInfo or DBDefinition of ParentNode if DBDefinitionInfo is empty.")>
        Public Overridable ReadOnly Property DBDefinition As DBDefinition
            Get
                ' A DBDefinitionInfo without a DefinitionGuid means no node-specific definition,
                ' so the parent's effective definition is used.
                If Not DBDefinitionInfo.DefinitionGuid.HasValue Then
                    Return ParentNode.DBDefinition
                Else
                    Return DBDefinitionInfo.DBDefinition
                End If
            End Get
        End Property

        Private WithEvents _DBDefinitionInfo As DBDefinitionInfo
        <IgnoreDataMember>
        <Browsable(True)>
        <Category("DataNode")>
        <Description("Data node specific DB definition.")>
        Public ReadOnly Property DBDefinitionInfo As DBDefinitionInfo
            Get
                If _DBDefinitionInfo Is Nothing Then
                    ' Created on first access with this node as owner, and watched through
                    ' WithEvents by OnDBDefinitionPropertyChanged.
                    _DBDefinitionInfo = New DBDefinitionInfo(Me)
                End If
                Return _DBDefinitionInfo
            End Get
        End Property

        Private Sub OnDBDefinitionPropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _DBDefinitionInfo.PropertyChanged
            ' Every change is re-raised with a "DBDefinitionInfo" prefix, so a change to
            ' "DBDefinition" yields both "DBDefinition" and "DBDefinitionInfoDBDefinition", while
            ' any other name X yields only "DBDefinitionInfoX".
            If e.PropertyName = "DBDefinition" Then RaisePropertyChanged("DBDefinition")
            RaisePropertyChanged("DBDefinitionInfo" & e.PropertyName)
        End Sub

        <DataMember(EmitDefaultValue:=False)>
        <Browsable(False)>
        Private Property DBDefinitionInfoData As DBDefinitionInfo
            Get
                ' Serialized only when a node-specific definition exists; otherwise Nothing is
                ' returned and EmitDefaultValue:=False omits it.
                If Me.DBDefinitionInfo.HasDefinition Then
                    Return _DBDefinitionInfo
                Else
                    Return Nothing
                End If
            End Get
            Set(value As DBDefinitionInfo)
                ' Assigning the WithEvents backing field also moves OnDBDefinitionPropertyChanged
                ' to the new instance.
                _DBDefinitionInfo = value
                RaisePropertyChanged("DBDefinitionInfo")
            End Set
        End Property

        <IgnoreDataMember>
        <Browsable(False)>
        Public ReadOnly Property DBAdapter As DBInterface.IDBAdapter
            Get
                ' Looked up again on every access from the effective DBDefinition, so a change to
                ' this node's or an ancestor's definition takes effect on the next call.
                Return M4App.GetDBAdapter(Me.DBDefinition)
            End Get
        End Property
#End Region

#Region "Table name and history table name"

        <DataMember()>
        <Category("DataNode")>
        <Browsable(True)>
        <Description("Table name. Must be valid table name for assigned DB.")>
        Public Property TableName As String
            Get
                Return _TableName
            End Get

            Set(value As String)
                ' An empty value throws only when it differs from the current name. Notifications
                ' are raised only after loaded is set, and they include Key and HistoryTableName
                ' because both derive from the table name.
                If _TableName <> value Then
                    If value = "" Then Throw New ApplicationException("TableName is mandatory.")
                    _TableName = value
                    If loaded Then
                        RaisePropertyChanged("TableName")

                        RaisePropertyChanged("Key")

                        RaisePropertyChanged("HistoryTableName")
                    End If
                End If
            End Set
        End Property
        Private _TableName As String

        <IgnoreDataMember>
        <Browsable(False)>
        Public ReadOnly Property QuotedTableName As String
            Get
                ' The adapter's quote characters wrap the name; with "[" and "]" the table Orders
                ' becomes [Orders].
                Return DBAdapter.LeftQuote & TableName & DBAdapter.RightQuote
            End Get
        End Property

        <IgnoreDataMember>
        <Category("DataNode")>
        <Browsable(True)>
        <Description("Table name of history table. Must be valid table name for assigned DB.")>
        Public ReadOnly Property HistoryTableName As String
            Get
                ' The history table name is the table name followed by the configured suffix: with
                ' suffix "_H", Orders gives Orders_H; an unset name gives "".
                If _TableName = "" Then
                    Return ""
                Else
                    Return _TableName & M4App.AppSettings.HistoryTableSuffix
                End If
            End Get
        End Property

        <IgnoreDataMember>
        <Browsable(False)>
        Public ReadOnly Property QuotedHistoryTableName As String
            Get
                Return DBAdapter.LeftQuote & HistoryTableName & DBAdapter.RightQuote
            End Get
        End Property

        Public Function GetTableName(historyTable As Boolean) As String
            ' Lets callers pick the main or history table name with the same flag used by
            ' FieldNames.
            If historyTable Then
                Return HistoryTableName
            Else
                Return TableName
            End If
        End Function

        ' ReadOnly is a property of Xceed grid PropertyGrid. It must be initialized there.
        <DataMember(EmitDefaultValue:=False)>
        <Category("DataNode")>
        <Browsable(True)>
        <Description("DB table name used on last creation.")>
        <[ReadOnly](True)>
        Public Property CreatedTableName As String
            Get
                ' Kept separately from TableName; this class only stores the value and raises a
                ' change on every assignment, even an unchanged one.
                Return _CreatedTableName
            End Get
            Set(value As String)
                _CreatedTableName = value
                RaisePropertyChanged("CreatedTableName")
            End Set
        End Property
        Private _CreatedTableName As String

        <DataMember(EmitDefaultValue:=False)>
        <Category("DataNode")>
        <Browsable(True)>
        <Description("DB history table name used on last creation.")>
        <[ReadOnly](True)>
        Public Property CreatedHistoryTableName As String
            Get
                ' Stored and announced like CreatedTableName, independent of HistoryTableName.
                Return _CreatedHistoryTableName
            End Get
            Set(value As String)
                _CreatedHistoryTableName = value
                RaisePropertyChanged("CreatedHistoryTableName")
            End Set
        End Property
        Private _CreatedHistoryTableName As String
#End Region

#Region "GetAttachedTableNames"

#Region "Attached DataNodes"
        Public Function GetAttachedDataNodes() As List(Of DataNode)
            ' First collects all descendants of this node, then the nodes reached through the
            ' access model's root nodes; the list does not include this node itself.
            Dim attachedDataNodes As New List(Of DataNode)

            ' Get all child nodes
            AddChildNodes(Me, attachedDataNodes)

            ' Get all child nodes in access model.
            For Each accessNode As AccessModelNode In AppModel.AccessModel.AccessModelNodes
                ' The cast selects the AccessRootNode overload of AddChildNodes rather than the
                ' DataNode one.
                AddChildNodes(DirectCast(accessNode, AccessRootNode), attachedDataNodes)
            Next

            Return attachedDataNodes
        End Function

        Private Sub AddChildNodes(node As DataNode, attachedDataNodes As List(Of DataNode))
            ' Pre-order: each child is added before its own children, so Lines comes before Notes
            ' in the Orders example above.
            For Each childNode As DataNode In node.ChildNodes
                attachedDataNodes.Add(childNode)
                AddChildNodes(childNode, attachedDataNodes)
            Next
        End Sub

        ''' <summary> Add child nodes and their data nodes in their access model if node is one of DataNodes. </summary>
        Private Sub AddChildNodes(node As AccessRootNode, attachedDataNodes As List(Of DataNode))
            ' If node is DataNode, the nodes from it and its children will be put in attachedDataNodes.
            Dim takeDataNodes As Boolean = node.DataNode Is Me

            ' Data nodes are collected only under an access node whose DataNode is this node; the
            ' recursion into child root nodes still runs for every access node, and there a child
            ' root node collects data nodes only if it belongs to this node as well.
            For Each childRootNode As AccessRootNode In node.ChildRootNodes
                'Remark: childnode of a DataNodeAC node brings new DataNode in the scenario.
                'The DataNodeAC node is just an adapter for the data node with access representation. It shares the properties of standard DataNode.

                ' The child root node should not be processed if it is attached to child DataNode.
                ' The value of DataNode nodes will be processed on the level which is one below.
                If Not childRootNode.ParentIsChildNode Then
                    ' This adds the descendants of the child root node's DataNode, not that
                    ' DataNode itself; child root nodes flagged ParentIsChildNode are skipped
                    ' entirely.
                    If takeDataNodes Then AddChildNodes(childRootNode.DataNode, attachedDataNodes)
                    AddChildNodes(childRootNode, attachedDataNodes)
                End If
            Next
        End Sub

#End Region

        Public Function GetAttachedTableNames(includeMe As Boolean, includeHistory As Boolean) As List(Of String)
            Dim attachedTableNames As New List(Of String)
            ' Own names come first. With includeMe and includeHistory both True, suffix "_H" and
            ' one attached node Lines under Orders, the result is Orders, Orders_H, Lines,
            ' Lines_H.
            If includeMe Then
                attachedTableNames.Add(TableName)
                If includeHistory Then
                    attachedTableNames.Add(HistoryTableName)
                End If
            End If

            For Each _dataNode As DataNode In GetAttachedDataNodes()
                attachedTableNames.Add(_dataNode.TableName)
                If includeHistory Then
                    attachedTableNames.Add(_dataNode.HistoryTableName)
                End If
            Next
            Return attachedTableNames
        End Function

        Public Function GetAttachedDBTableNames(includeMe As Boolean, includeHistory As Boolean) As List(Of String)
            Dim attachedTableNames As New List(Of String)

            For Each attachedTableName As String In GetAttachedTableNames(includeMe, includeHistory)
                ' Every candidate name is checked through this node's adapter, and the original
                ' order is kept for the names that exist.
                If DBAdapter.TableExists(attachedTableName) Then
                    attachedTableNames.Add(attachedTableName)
                End If
            Next

            Return attachedTableNames
        End Function
#End Region

    End Class

End Namespace
