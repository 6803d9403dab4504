' Holds the data model of an application: its root data nodes, the database definitions it uses,
' default foreign key and history settings, and the IDs used for naming database objects. In
' Creator mode DBDefinitions is rebuilt from app settings and user definitions on every read, and
' the serialized CustomDBDefinitions keeps only the definitions referenced by the model or any
' data node, found by a recursive walk. Other modes use the deserialized subset as is. Field IDs
' come from a persisted counter and are remembered per field name.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace ApplicationModel
<DataContract()> Partial Public Class DataModel
    Inherits AppModelItem
    Public Sub New(appModel As AppModel)
        MyBase.New(appModel)
        Title = "Data Model"
        IsMandatory = True
    End Sub

#Region "RootNodes"
    Private _DataRootNodes As ObservableCollection(Of DataRootNode)

    <DataMember()> <Browsable(False)>
    Public Property DataRootNodes As ObservableCollection(Of DataRootNode)
        Get
            If _DataRootNodes Is Nothing Then
                _DataRootNodes = New ObservableCollection(Of DataRootNode)
            End If
            Return _DataRootNodes
        End Get
        Set(value As ObservableCollection(Of DataRootNode))
            ' Rejects Nothing and points each node's DataModel back to this model, which is how
            ' root nodes restored by deserialization get their parent.
            If value Is Nothing Then
                Throw New System.ArgumentNullException("value")
            End If
            _DataRootNodes = value
            For Each node In Me._DataRootNodes
                node.DataModel = Me
            Next
        End Set
    End Property

    ''' <summary>
    ''' Linear scan that returns the first root node whose Key equals the given key, or Nothing if
    ''' none matches.
    ''' </summary>
    Public Function GetRootNode(key As String) As DataRootNode
        For Each item In DataRootNodes
            If item.Key = key Then Return item
        Next
        Return Nothing
    End Function

    Public Function AddNewRootNode() As DataRootNode
        ' The configured default table name is the base, and every name collected by GetTableNames
        ' is passed in so the generated title is not already taken.
        Dim title As String = Tools.StringFunctions.GetIndexedName(M4App.AppSettings.DefaultTableName, GetTableNames)
        Return AddNewRootNode(title)
    End Function

    Public Function AddNewRootNode(title As String) As DataRootNode
        If title Is Nothing Then Throw New System.ArgumentNullException("title")

        Dim node As New DataRootNode(Me)
        node.TableName = title
        ' The stored table name is the title trimmed with every space removed, e.g. " Order Items
        ' " becomes "OrderItems".
        node.TableName = title.Trim.Replace(" ", "")
        node.StatusMain.SetStatus(DBStatus.Added)
        node.StatusHistory.SetStatus(DBStatus.Added)
        DataRootNodes.Add(node)
        Return node
    End Function
#End Region

    <IgnoreDataMember()>
    <Browsable(False)>
    Public ReadOnly Property DBDefinitions As DBDefinitions
        Get
            ' In Creator mode a new DBDefinitions is built on every read, so it reflects the
            ' current app and user definitions; other modes return the custom subset restored from
            ' the saved model.
            If M4App.AppSettings.M4AppType = M4AppType.Creator Then
                _DBDefinitions = New DBDefinitions
                ' Each definition is added under its Guid, app-settings definitions first and then
                ' user definitions.
                For Each item In GetCreatorDBDefinitions()
                    _DBDefinitions.Add(item.Guid, item)
                Next
            Else
                _DBDefinitions = CustomDBDefinitions
            End If

            Return _DBDefinitions
        End Get
    End Property

    ''' <summary>
    ''' Holds only the value produced by the most recent read of DBDefinitions.
    ''' </summary>
    Private _DBDefinitions As DBDefinitions

    <DataMember()> <Browsable(False)>
    Private Property CustomDBDefinitions As DBDefinitions
        Get
            ' In Creator mode reading this during serialization computes the referenced subset, so
            ' a saved model carries just the definitions it uses; otherwise the deserialized value
            ' is returned.
            If M4App.AppSettings.M4AppType = M4AppType.Creator Then
                Return GetCustomDBDefinitions()
            Else
                Return _CustomDBDefinitions
            End If
        End Get
        Set(value As DBDefinitions)
            _CustomDBDefinitions = value
        End Set
    End Property
    Private _CustomDBDefinitions As DBDefinitions

    Private Function GetCreatorDBDefinitions() As List(Of DBDefinition)
        Dim definitions As New List(Of DBDefinition)

        For Each item In M4App.AppSettings.DBDefinitions.Items
            definitions.Add(item)
        Next
        For Each item In M4App.UserDBDefinitions.Items
            definitions.Add(item)
        Next

        Return definitions
    End Function

    Private Function GetCustomDBDefinitions() As DBDefinitions
        Dim customDBDefinitions As New DBDefinitions
        ' This method is reached only in Creator mode, so this is the full set rebuilt from app
        ' settings and user definitions.
        Dim creatorDBDefinitions = Me.DBDefinitions

        ' The model-level definition is copied first if one is selected, then each data node's
        ' definition, each stored under its own Guid.
        If DBDefinitionInfo.DefinitionGuid.HasValue Then customDBDefinitions(DBDefinitionInfo.DefinitionGuid.Value) = creatorDBDefinitions(DBDefinitionInfo.DefinitionGuid.Value)

        For Each rootNode In DataRootNodes
            AddCustomDBDefinitions(rootNode, customDBDefinitions, creatorDBDefinitions)
        Next
        Return customDBDefinitions
    End Function
    ''' <summary>
    ''' Depth first: copies the node's referenced definition, if it has one, then recurses into
    ''' every child node.
    ''' </summary>
    Private Sub AddCustomDBDefinitions(node As DataNode, customDefinitions As DBDefinitions, creatorDefinitions As DBDefinitions)
        If node.DBDefinitionInfo.DefinitionGuid.HasValue Then customDefinitions(node.DBDefinitionInfo.DefinitionGuid.Value) = creatorDefinitions(node.DBDefinitionInfo.DefinitionGuid.Value)
        For Each childNode In node.ChildNodes
            AddCustomDBDefinitions(childNode, customDefinitions, creatorDefinitions)
        Next
    End Sub

    ''' <summary>
    ''' Returns DBDefinition of DBDefinitionInfo or DBDefinition of M4App if DBDefinitionInfo is empty.
    ''' </summary>
    <IgnoreDataMember()>
    <Browsable(True), [ReadOnly](True), Category("DataModel")>
    <Description("DB definition used for this model. Returns DBDefinition of DBDefinitionInfo or DBDefinition of M4App if DBDefinitionInfo is empty.")>
    Public ReadOnly Property DBDefinition As DBDefinition
        Get
            ' A model with no definition Guid of its own falls back to the application-wide
            ' M4App.DBDefinition.
            If DBDefinitionInfo.DefinitionGuid Is Nothing Then
                Return M4App.DBDefinition
            Else
                Return DBDefinitionInfo.DBDefinition
            End If
        End Get
    End Property
    ''' <summary>
    ''' WithEvents so OnDBDefinitionInfoPropertyChanged follows whichever instance is assigned,
    ''' including one set by deserialization.
    ''' </summary>
    Private WithEvents _DBDefinitionInfo As DBDefinitionInfo
    <DataMember(EmitDefaultValue:=False)> <Browsable(False)>
    Private Property DBDefinitionData As DBDefinitionInfo
        Get
            ' Returns Nothing when no definition is selected, so with EmitDefaultValue False
            ' nothing is written; reading DBDefinitionInfo here creates the default instance if
            ' needed.
            If DBDefinitionInfo.DefinitionGuid Is Nothing Then
                Return Nothing
            Else
                Return _DBDefinitionInfo
            End If
        End Get
        Set(value As DBDefinitionInfo)
            ' Replacing the instance rewires the WithEvents handler and announces that
            ' DBDefinition may now resolve differently.
            _DBDefinitionInfo = value
            RaisePropertyChanged("DBDefinition")
        End Set
    End Property
    <IgnoreDataMember()>
    <Browsable(True)>
    <Category("DataModel")>
    <Description("Data model specific DB definition.")>
    Public ReadOnly Property DBDefinitionInfo As DBDefinitionInfo
        Get
            ' Created on first access with this model as owner, so callers never get Nothing.
            If _DBDefinitionInfo Is Nothing Then
                _DBDefinitionInfo = New DBDefinitionInfo(Me)
            End If
            Return _DBDefinitionInfo
        End Get
    End Property
    Private Sub OnDBDefinitionInfoPropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _DBDefinitionInfo.PropertyChanged
        If e.PropertyName = "DBDefinition" Then RaisePropertyChanged("DBDefinition")
        ' Forwards every change under a prefixed name, e.g. a change of "DefinitionGuid" is raised
        ' as "DBDefinitionInfoDefinitionGuid".
        RaisePropertyChanged("DBDefinitionInfo" & e.PropertyName)
    End Sub

    Private _ForeignKeyUpdateRule As ForeignKey = ForeignKey.None
    ''' <summary>
    ''' Default foreign key rule for updates. NOTE: Foreign keys are set on IDFields only. The data type of these fields is GUID.
    ''' They can not be updated in GALNOTIA standard component and functions and usually there is no reason to do so. For this the ForeignKeyUpdateRule
    ''' should be set to None, unless you plan for any reason to do updates on IDFields.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    <Browsable(True), Category("DataModel")>
    <Description("Default foreign key rule for updates. NOTE: Foreign keys are set on IDFields only. The data type of these fields is GUID. They can not be updated in GALNOTIA standard component and functions and usually there is no reason to do so. For this the ForeignKeyUpdateRule should be set to None, unless you plan for any reason to do updates on IDFields.")>
    Public Property ForeignKeyUpdateRule As ForeignKey
        Get
            Return _ForeignKeyUpdateRule
        End Get
        Set(value As ForeignKey)
            _ForeignKeyUpdateRule = value
            RaisePropertyChanged("ForeignKeyUpdateRule")
        End Set
    End Property

    Private _ForeignKeyDeleteRule As ForeignKey = ForeignKey.None
    ''' <summary>
    ''' Default foreign key rule for deletion.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    <Browsable(True), Category("DataModel")>
    <Description("Default foreign key rule for deletion.")>
    Public Property ForeignKeyDeleteRule As ForeignKey
        Get
            Return _ForeignKeyDeleteRule
        End Get
        Set(value As ForeignKey)
            _ForeignKeyDeleteRule = value
            RaisePropertyChanged("ForeignKeyDeleteRule")
        End Set
    End Property

    Private _DataModelID As Integer?

    ''' <summary>
    ''' ID between 1000 and 9999 used for naming indexes, primary keys, foreign keys, default constraints, sequences and triggers.
    ''' Must be unique for different application models, creating database objects on the same database schema.
    ''' When the application model is created, a random integer is generated. For the unlikely case, that multiple application models on the same 
    ''' schema have the same DataModelID, the value needs to be modified.
    ''' </summary>
    <DataMember()>
    <Browsable(False)>
    Public Property DataModelID As Integer
        Get
            ' Generated on first read and then kept; Random.Next excludes its upper bound, so the
            ' value lies between 1000 and 9998. Because the property is a DataMember, saving the
            ' model stores the generated value.
            If _DataModelID Is Nothing Then
                Dim rnd As New System.Random
                _DataModelID = rnd.Next(1000, 9999)
            End If
            Return _DataModelID.Value
        End Get
        Set(value As Integer)
            _DataModelID = value
        End Set
    End Property

    Private _DataModelIDObject As DataModelIDObject

    <IgnoreDataMember()>
    <Browsable(True)>
    <DisplayName("DataModelID")>
    <Category("DataModel")>
    <[ReadOnly](True)>
    <Description("ID between 1000 and 9999 used for naming indexes, primary keys, foreign keys, default constraints, sequences and triggers. Must be unique for different application models, creating database objects on the same database schema.  When the application model is created, a random integer is generated. For the unlikely case, that multiple application models on the same schema have the same DataModelID, the value needs to be modified.")>
    Public ReadOnly Property DataModelIDObject As DataModelIDObject
        Get
            ' Created on first read and linked back to this model.
            If _DataModelIDObject Is Nothing Then
                _DataModelIDObject = New DataModelIDObject
                _DataModelIDObject.DataModel = Me
            End If
            Return _DataModelIDObject
        End Get
    End Property

#Region "Field Naming"
    ''' <summary>
    ''' Starts at 1000, so the first field name without a stored ID gets 1001.
    ''' </summary>
    Private _LastFieldID As Integer = 1000

    ''' <summary>
    ''' Returns the stored ID for a known field name; otherwise advances LastFieldID and records the
    ''' new name and ID pair, e.g. with LastFieldID 1005 a new name gets 1006, and later calls for
    ''' that name return 1006 again.
    ''' </summary>
    Public Function GetFieldID(fieldName As String) As Integer

        Dim existingID = Me.FieldIDs.GetFieldID(fieldName)
        If existingID IsNot Nothing Then
            Return existingID.Value
        Else
            Dim newFieldID = New FieldID
            ' The counter is advanced through the serialized property, so after reloading, new IDs
            ' continue from the saved value.
            LastFieldID = LastFieldID + 1
            newFieldID.ID = LastFieldID
            newFieldID.FieldName = fieldName
            Me.FieldIDs.Add(newFieldID)
            Return newFieldID.ID
        End If

    End Function

    <DataMember()>
    <Browsable(False)>
    Public Property LastFieldID As Integer
        Get
            Return _LastFieldID
        End Get
        Set(value As Integer)
            _LastFieldID = value
        End Set
    End Property

    Private _FieldIDs As FieldIDs
    <DataMember()>
    <Browsable(False)>
    Public Property FieldIDs As FieldIDs
        Get
            If _FieldIDs Is Nothing Then
                _FieldIDs = New FieldIDs
            End If
            Return _FieldIDs
        End Get
        Set(value As FieldIDs)
            ' Nothing is accepted here; the getter then creates an empty FieldIDs on the next
            ' read.
            _FieldIDs = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Each root node appends its names into one shared list, which AddNewRootNode uses to pick an
    ''' unused default name.
    ''' </summary>
    Public Function GetTableNames() As List(Of String)
        Dim tableNames As New List(Of String)
        For Each rootNode In DataRootNodes
            rootNode.AddTableNames(tableNames)
        Next
        Return tableNames
    End Function


    Private _WriteHistory As Boolean
    ''' <summary>
    ''' Set to true to create history tables to track all data changes.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    <Browsable(True), Category("DataModel")>
    <Description("Default setting. Set to true to create history tables to track all data changes.")>
    Public Property WriteHistory As Boolean
        Get
            Return _WriteHistory
        End Get
        Set(value As Boolean)
            _WriteHistory = value
            RaisePropertyChanged("WriteHistory")
        End Set
    End Property

    Private _IsEditedOutsideM4 As Boolean
    ''' <summary>
    ''' Set to true, if data is edited outside of GALNOTIA Back Office. If true, new GUID is used as default value for M4IDs. Existing null values will be updated with new GUIDs.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False)>
    <Browsable(True), Category("DataModel")>
    <Description("Set to true, if data is edited outside of GALNOTIA Back Office. If true, new GUID is used as default value for M4IDs. Existing null values will be updated with new GUIDs.")>
    Public Property IsEditedOutsideM4 As Boolean
        Get
            Return _IsEditedOutsideM4
        End Get
        Set(value As Boolean)
            _IsEditedOutsideM4 = value
            RaisePropertyChanged("IsEditedOutsideM4")
        End Set
    End Property


End Class
End Namespace
