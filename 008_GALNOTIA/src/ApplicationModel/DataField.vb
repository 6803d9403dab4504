' DataField models one database column of the table that its parent DataNode describes, for both
' the main table and its history table. A new field marks both statuses Added. After construction
' or after deserialization, Intro arms the name-uniqueness check and the regeneration of
' DataProperties, and subscribes the field to its own PropertyChanged so that later edits to the
' listed properties mark both statuses Changed. The field also builds quoted names and database
' identifiers, draws its FieldID from the data model's counter, and keeps DefaultValue valid for
' its DataProperties. GetAttachedAccessFields finds the access-model fields that point at this
' instance.
Imports GALNOTIA.DBInterface
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes
Imports GALNOTIA.Exceptions
Imports System.ComponentModel
Imports GALNOTIA.ApplicationModel.DataModelItem
Imports System.Runtime.Serialization
Imports GALNOTIA.Tools

Namespace ApplicationModel
    <DataContract()>
    Public Class DataField
        Inherits DataModelItem
        ''' <summary>
        ''' Stays False until Intro runs. While it is False, the ColumnName duplicate check and the
        ''' DataProperties rebuild in the DataType setter are skipped, so members restored in any
        ''' order neither throw nor overwrite each other.
        ''' </summary>
        Private isLoaded As Boolean

        ''' <summary>
        ''' Both statuses are set to Added before Intro attaches the change handler.
        ''' </summary>
        Public Sub New(parentNode As DataNode)
            MyBase.New(parentNode)
            StatusMain.SetStatus(DBStatus.Added)
            StatusHistory.SetStatus(DBStatus.Added)
            Intro()
        End Sub

#Region "Loading"

        ''' <summary>
        ''' Runs after all data members are restored, so the values being loaded do not pass through
        ''' the status handler or the load-time checks.
        ''' </summary>
        <OnDeserialized>
        Private Sub OnDeserialized(context As StreamingContext)
            Intro()
        End Sub

        ''' <summary>
        ''' Called once from each creation path, the constructor or OnDeserialized; each call adds
        ''' another handler.
        ''' </summary>
        Private Sub Intro()
            isLoaded = True
            AddHandler PropertyChanged, AddressOf MePropertyChanged
        End Sub

#End Region

#Region "Identification"

        ''' <summary>
        ''' Derived types may override this; GetDBIndexType uses it to decide whether history
        ''' indexes are relaxed.
        ''' </summary>
        <Browsable(False), IgnoreDataMember>
        Public Overridable ReadOnly Property IsStandardField As Boolean
            Get
                Return False
            End Get
        End Property

        <Browsable(False), IgnoreDataMember>
        Public Overrides ReadOnly Property Header As String
            Get
                ' In VB a Nothing title compares equal to "", so an unset title also falls back to
                ' ColumnName.
                If Title <> "" Then
                    Return Title
                Else
                    Return ColumnName
                End If
            End Get
        End Property

#End Region

#Region "Name"
        Private _ColumnName As String

        <DataMember, Category("DataField"), Description("Name of DB column.")>
        Public Property ColumnName As String
            Get
                Return _ColumnName
            End Get
            Set(value As String)

                ' VB string comparison treats Nothing and "" as equal, so assigning "" to an unset
                ' name is a no-op rather than an error.
                If _ColumnName <> value Then

                    ' This test also rejects Nothing.
                    If value = "" Then
                        Throw New ApplicationException($"ColumnName is mandatory.")
                    End If

                    If isLoaded Then
                        ' Because value differs from the current name, a match here means another
                        ' field already uses it.
                        If ParentNode.FieldNames(True, True).Contains(value) Then
                            Throw New ApplicationException($"Column name ""{value}"" is used by another column. Table: {ParentNode.TableName}")
                        End If
                    End If

                    _ColumnName = value
                    RaisePropertyChanged("ColumnName")
                    ' These derived properties embed the name, so bound views are told to refresh
                    ' them too.
                    RaisePropertyChanged("QuotedFullColumnName")
                    RaisePropertyChanged("Header")
                End If
            End Set
        End Property

        <Browsable(False), IgnoreDataMember>
        Public ReadOnly Property QuotedColumnName As String
            Get
                ' Needs a ParentNode with a DBAdapter. For example, with quotes "[" and "]",
                ' column Id gives "[Id]".
                Return ParentNode.DBAdapter.LeftQuote + ColumnName + ParentNode.DBAdapter.RightQuote
            End Get
        End Property

#End Region

#Region "Creation column name"

        ''' <summary>
        ''' Records the name the column had when it was created in the main table.
        ''' EmitDefaultValue:=False leaves it out of the serialized data while it is Nothing.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False), Browsable(False)>
        Public Property CreatedColumnName As String

        <DataMember(EmitDefaultValue:=False), Browsable(False)>
        Public Property CreatedHistoryColumnName As String

        ''' <summary>
        ''' Copies the current ColumnName into the main-table or history-table record, chosen by the
        ''' flag.
        ''' </summary>
        Public Sub SetCreatedColumnName(historyColumn As Boolean)
            If historyColumn Then
                CreatedHistoryColumnName = ColumnName
            Else
                CreatedColumnName = ColumnName
            End If
        End Sub

        Public Function GetCreatedColumnName(historyTable As Boolean) As String
            If historyTable Then
                GetCreatedColumnName = CreatedHistoryColumnName
            Else
                GetCreatedColumnName = CreatedColumnName
            End If
        End Function

#End Region

#Region "Name utils"

        ''' <summary>
        ''' Produces the same text as FullFieldName. For example, table Orders and column Id give
        ''' "Orders.Id", or just "Id" when there is no parent.
        ''' </summary>
        <IgnoreDataMember, Browsable(False)>
        Public ReadOnly Property FullColumnName As String
            Get
                If ParentNode Is Nothing Then
                    Return _ColumnName
                Else
                    Return $"{ParentNode.TableName}.{ _ColumnName}"
                End If
            End Get
        End Property

        <Browsable(False), IgnoreDataMember>
        Public ReadOnly Property QuotedFullColumnName As String
            Get
                ' The ?. operator yields Nothing when there is no parent, and VB concatenation
                ' treats Nothing as empty. A parentless field therefore gets its bare name, and a
                ' field of Orders gets "[Orders].[Id]" under bracket quotes.
                Dim leftQuote As String = ParentNode?.DBAdapter.LeftQuote
                Dim rightQuote As String = ParentNode?.DBAdapter.RightQuote
                If ParentNode Is Nothing Then
                    Return leftQuote + _ColumnName + rightQuote
                Else
                    Return leftQuote + ParentNode.TableName + rightQuote + "." + leftQuote + _ColumnName + rightQuote
                End If
            End Get
        End Property

        <Browsable(False), IgnoreDataMember>
        Public ReadOnly Property FullFieldName As String
            Get
                If ParentNode Is Nothing Then
                    Return _ColumnName
                Else
                    Return $"{ParentNode.TableName}.{ _ColumnName}"
                End If
            End Get
        End Property

        <Browsable(False), IgnoreDataMember>
        Public ReadOnly Property ParameterKey As String
            Get
                ' Reading FieldID can allocate a new ID as a side effect. Column Id with ID 17
                ' gives "Id17".
                If FieldID.HasValue Then
                    Return ColumnName + FieldID.ToString
                Else
                    Return ColumnName
                End If
            End Get
        End Property

        ''' <summary>
        ''' Builds a database object name from a two-letter prefix per IdentifierType. For app-model
        ''' nodes every "GALNOTIA" in the table name becomes "GALNOTIA"+prefix, or "M4H"+prefix for
        ''' history, and the column name is appended: table "GALNOTIAOrders", PrimaryKey, column "Id"
        ''' gives "GALNOTIAPKOrdersId" or "M4HPKOrdersId". Other nodes use DataModelID and FieldID
        ''' instead of names: model 3, ForeignKey, field 17 gives "GALNOTIA3FK17" or "M4H3FK17", so
        ''' renaming the column leaves those identifiers unchanged.
        ''' </summary>
        Public Function GetIdentifier(type As IdentifierType, historyTable As Boolean) As String
            ' Each IdentifierType value that is handled maps to a two-letter tag. Any other value
            ' throws before a name is built.
            Dim idPrefix As String
            Select Case type
                Case IdentifierType.Index
                    idPrefix = "IN"
                Case IdentifierType.PrimaryKey
                    idPrefix = "PK"
                Case IdentifierType.ForeignKey
                    idPrefix = "FK"
                Case IdentifierType.DefaultConstraint
                    idPrefix = "DC"
                Case IdentifierType.Sequence
                    idPrefix = "SQ"
                Case IdentifierType.Trigger
                    idPrefix = "TR"
                Case Else
                    Throw New Exception("DataField.GetIdentifier. Unexpected IdentifierType: " & type.ToString)
            End Select

            If historyTable Then
                If ParentNode.IsAppModelNode Then
                    Return ParentNode.TableName.Replace("GALNOTIA", "M4H" & idPrefix) & ColumnName
                Else
                    ' FieldID is read here, so building an identifier can allocate the field's ID.
                    Return "M4H" & ParentNode.AppModel.DataModel.DataModelID.ToString & idPrefix & FieldID.ToString
                End If
            Else
                If ParentNode.IsAppModelNode Then
                    Return ParentNode.TableName.Replace("GALNOTIA", "GALNOTIA" & idPrefix) & ColumnName
                Else
                    Return "GALNOTIA" & ParentNode.AppModel.DataModel.DataModelID.ToString & idPrefix & FieldID.ToString
                End If
            End If
        End Function

#End Region

#Region "ID"

        ''' <summary>
        ''' Nothing until first read or explicit assignment.
        ''' </summary>
        Private _FieldID As Integer?

        <DataMember, [ReadOnly](True), Browsable(True), Category("DataField"), Description("Numeric field ID. Unique for data model scope.")>
        Public Overridable Property FieldID As Integer?
            Get
                ' The ID is allocated lazily from the data model's LastFieldID counter. If the
                ' counter is 16, the first read raises it to 17 and stores 17. Without a parent or
                ' a data model, the getter returns Nothing and retries on the next read.
                If Not _FieldID.HasValue Then
                    If ParentNode IsNot Nothing Then
                        Dim dataModel As DataModel = ParentNode.GetDataModel
                        If dataModel IsNot Nothing Then
                            dataModel.LastFieldID += 1
                            _FieldID = dataModel.LastFieldID
                        End If
                    End If
                End If
                Return _FieldID
            End Get
            Set(value As Integer?)
                ' Assigning bypasses the counter and raises no PropertyChanged, so it does not
                ' mark the field Changed.
                _FieldID = value
            End Set
        End Property

#End Region

#Region "Data type"

        <DataMember, Browsable(True), Category("DataField"), Description("Type of DB index.")>
        Public Property IndexType As IndexType
            Get
                Return _IndexType
            End Get
            Set(value As IndexType)
                If _IndexType <> value Then
                    _IndexType = value
                    RaisePropertyChanged("IndexType")
                End If
            End Set
        End Property

        Private _IndexType As IndexType = IndexType.None

        Public Function GetDBIndexType(getHistoryTableType As Boolean) As IndexType
            ' For a non-standard field in the history table, PrimaryKey and Unique are reported as
            ' NotUnique, so the history index does not enforce uniqueness. Standard fields and
            ' main-table requests get IndexType unchanged.
            If getHistoryTableType AndAlso Not IsStandardField Then
                If IndexType = IndexType.PrimaryKey OrElse IndexType = IndexType.Unique Then Return IndexType.NotUnique
            End If
            Return IndexType
        End Function

        <DataMember, Browsable(True), Category("DataField"), Description("DB data type")>
        Public Property DataType As DataType
            Get
                Return _DataType
            End Get
            Set(value As DataType)
                If _DataType <> value Then
                    _DataType = value
                    ' After load, a new type replaces DataProperties with a set built for it. That
                    ' replacement raises "DataProperties" before "DataType" is raised. During
                    ' deserialization the restored DataProperties are kept.
                    If isLoaded Then
                        DataProperties = DataProperties.GetDataProperties(Me)
                    End If
                    RaisePropertyChanged("DataType")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The default matches the StringProperties instance that _DataProperties starts with.
        ''' </summary>
        Private _DataType As DataType = DataType.StringData

        <IgnoreDataMember, Browsable(False)>
        Public ReadOnly Property ValueDataType As ValueDataType
            Get
                ' Several database types share one value type: AutoIncrementData and IntegerData
                ' both give IntegerData, and DateTimeData and DateData both give DateData. Types
                ' not listed throw UnexpectedDataTypeException.
                Select Case DataType
                    Case DataType.AutoIncrementData, DataType.IntegerData
                        Return ValueDataType.IntegerData
                    Case DataType.BooleanData
                        Return ValueDataType.BooleanData
                    Case DataType.DateTimeData, DataType.DateData
                        Return ValueDataType.DateData
                    Case DataType.DecimalData
                        Return ValueDataType.DecimalData
                    Case DataType.GUIDData
                        Return ValueDataType.GUIDData
                    Case DataType.StringData, DataType.ImagePathData
                        Return ValueDataType.StringData
                    Case DataType.TimeData
                        Return ValueDataType.TimeData
                    Case Else
                        Throw New UnexpectedDataTypeException(DataType)
                End Select
            End Get
        End Property

#End Region

#Region "Data properties"

        <DataMember(EmitDefaultValue:=False), Browsable(True), Category("DataField"), Description("Data type specific properties."), ExpandableObject>
        Public Property DataProperties As DataProperties
            Get
                Return _DataProperties
            End Get
            Set(value As DataProperties)
                ' Compares references, so assigning the same instance again raises nothing. The
                ' new object gets its DataField back-reference set to this field.
                If _DataProperties IsNot value Then
                    _DataProperties = value
                    _DataProperties.DataField = Me
                    RaisePropertyChanged("DataProperties")
                End If
            End Set
        End Property

        ''' <summary>
        ''' WithEvents moves the PropertyChanged subscription to each new object assigned here.
        ''' </summary>
        Private WithEvents _DataProperties As DataProperties = New StringProperties(Me)

        Private Sub OnDataPropertiesPropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _DataProperties.PropertyChanged
            ' Any change to the data properties rechecks the current default against them, and a
            ' default that no longer fits is cleared to Nothing.
            If Not _DataProperties.Validate(DefaultValue, False).IsValid Then
                DefaultValue = Nothing
            End If

            ' Nested changes are re-raised as "DataProperties.<name>". Only the bare
            ' "DataProperties" name is in the list MePropertyChanged reacts to.
            If e.PropertyName = "DataProperties" Then
                RaisePropertyChanged("DataProperties")
            Else
                RaisePropertyChanged("DataProperties." & e.PropertyName)
            End If

            ' When a DateProperties set switches on SystemDateIsDefaultValue, the stored fixed
            ' default is cleared.
            If e.PropertyName = "SystemDateIsDefaultValue" Then
                If TypeOf DataProperties Is DateProperties AndAlso DirectCast(DataProperties, DateProperties).SystemDateIsDefaultValue Then DefaultValue = Nothing
            End If
        End Sub

#End Region

#Region "IgnoreDiscrepantColumnType"

        <DataMember, Browsable(True), Category("DataField"),
         Description("Set to true to ignore database column type check results and to omit type altering for this field. This option can be used if you have integrated existing columns with different column types than the ones used by GALNOTIA Back Office.")>
        Public Property IgnoreDiscrepantColumnType As Boolean
            Get
                Return _IgnoreDiscrepantColumnType
            End Get
            Set(value As Boolean)
                ' This setter raises PropertyChanged on every assignment, even when the value is
                ' unchanged. The property is not in the status list, so it never marks the field
                ' Changed.
                _IgnoreDiscrepantColumnType = value
                RaisePropertyChanged("IgnoreDiscrepantColumnType")
            End Set
        End Property

        Private _IgnoreDiscrepantColumnType As Boolean

#End Region

#Region "DefaultValue"
        <DataMember(EmitDefaultValue:=False), Browsable(False)>
        Public Property DefaultValue As Object
            Get
                Return _DefaultValue
            End Get
            Set(value As Object)
                ' Only a real difference stores the value, pushes it into the editor wrapper and
                ' raises the event, which in turn marks the field Changed.
                If Tools.ValueTypeFunctions.ValuesAreDifferent(_DefaultValue, value) Then
                    _DefaultValue = value
                    DefaultValueObject.SetValue(value)
                    RaisePropertyChanged("DefaultValue")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Wrapper shown in the property grid under the name "DefaultValue". The raw DefaultValue
        ''' is hidden there and is what gets serialized. The wrapper is not serialized and is
        ''' rebuilt lazily on first access.
        ''' </summary>
        <IgnoreDataMember, Browsable(True), Category("DataField"), Description("Value that will be assigned to field on creation."), DisplayName("DefaultValue")>
        Public ReadOnly Property DefaultValueObject As DefaultValueObject
            Get
                If _DefaultValueObject Is Nothing Then _DefaultValueObject = New DefaultValueObject(Me)
                Return _DefaultValueObject
            End Get
        End Property

        Private _DefaultValue As Object

        Private _DefaultValueObject As DefaultValueObject
#End Region

#Region "Status"
        Private Sub MePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' Only these five property names change status. Edits to other properties leave
            ' StatusMain and StatusHistory as they are.
            If e.PropertyName = "ColumnName" OrElse
               e.PropertyName = "IndexType" OrElse
               e.PropertyName = "DataType" OrElse
               e.PropertyName = "DataProperties" OrElse
               e.PropertyName = "DefaultValue" Then
                StatusMain.SetStatus(DBStatus.Changed)
                StatusHistory.SetStatus(DBStatus.Changed)
            End If
        End Sub

#End Region

#Region "Access field utils"

        ''' <summary>
        ''' Searches every root node of the access model and collects the AccessFields whose
        ''' DataField is this exact instance, compared by reference.
        ''' </summary>
        Public Function GetAttachedAccessFields() As List(Of AccessField)
            Dim attachedFields As New List(Of AccessField)
            For Each accessRootNode As AccessModelNode In AppModel.AccessModel.AccessModelNodes
                AddAttachedAccessFields(attachedFields, accessRootNode)
            Next
            Return attachedFields
        End Function

        ''' <summary>
        ''' Depth-first walk: the node's own fields first, then its ChildNodes, then, for a root
        ''' node, its ChildRootNodes. Results are appended in that order.
        ''' </summary>
        Private Sub AddAttachedAccessFields(ByRef attachedFields As List(Of AccessField), accessNode As AccessNode)
            For Each accessField As AccessField In accessNode.Fields
                If accessField.DataField Is Me Then attachedFields.Add(accessField)
            Next

            For Each childAccessNode As AccessNode In accessNode.ChildNodes
                AddAttachedAccessFields(attachedFields, childAccessNode)
            Next

            If TypeOf accessNode Is AccessRootNode Then
                For Each childAccessRootNode As AccessRootNode In DirectCast(accessNode, AccessRootNode).ChildRootNodes
                    AddAttachedAccessFields(attachedFields, childAccessRootNode)
                Next
            End If

        End Sub

#End Region

    End Class

End Namespace
