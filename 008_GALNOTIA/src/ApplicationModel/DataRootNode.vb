' Root data node tied to a DataModel. Each of its settings takes a local value when one is set and
' otherwise falls back to the DataModel's value. These settings are write history,
' IsEditedOutsideM4, the foreign key update and delete rules, and the DB definition. The DataModel
' comes in through the constructor and also becomes the parent item. It is excluded from
' serialization, so after deserialization it has to be assigned again before any fallback is read.
' ParentAccessNodes records which AccessRootNode links which parent DataRootNode, and the
' two-argument TryAddParentNode and TryRemoveParentNode keep that map in step with the
' single-argument overloads of the base class.
Imports System.Runtime.Serialization
Imports GALNOTIA.EmployModel
Imports GALNOTIA.Types

Namespace ApplicationModel
    <DataContract()>
    Public Class DataRootNode
        Inherits DataNode

        Public Sub New(dataModel As DataModel)

            ' The base receives no parent; the DataModel is attached as ParentItem right after.
            MyBase.New(Nothing)
            _DataModel = dataModel
            ParentItem = dataModel

        End Sub


        <IgnoreDataMember()>
        <System.ComponentModel.Browsable(False)>
        <System.ComponentModel.Category("DataRootNode")>
        Public Property DataModel As DataModel
            Get
                Return _DataModel
            End Get
            Set(value As DataModel)
                _DataModel = value
            End Set
        End Property

        Public Overrides Function GetDataModel() As DataModel

            Return DataModel

        End Function

        <IgnoreDataMember()>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.Category("DataRootNode")>
        <System.ComponentModel.Description("Returns true if WriteHistorySetting is set to Yes, false if WriteHistorySetting is set to No and otherwise DataModel.WriteHistory.")>
        Public Overrides ReadOnly Property WriteHistory As Boolean
            Get
                Dim rtn As Boolean
                ' Yes and No force the result; any other WriteHistorySetting value defers to
                ' DataModel, which must therefore be set.
                Select Case WriteHistorySetting
                Case ThreeStateType.Yes
                    rtn = True
                Case ThreeStateType.No
                    rtn = False
                Case Else
                    rtn = DataModel.WriteHistory
                End Select
                Return rtn
            End Get
        End Property


        <IgnoreDataMember()>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.Category("DataRootNode")>
        <System.ComponentModel.Description("Overrides DataNode property. If true, new GUID is used as default value for M4IDs. Existing null values will be updated with new GUIDs.")>
        <System.ComponentModel.ReadOnly(True)>
        Public Overrides ReadOnly Property IsEditedOutsideM4 As Boolean
            Get
                Dim rtn As Boolean
                ' Same three-way rule as WriteHistory, applied to IsEditedOutsideM4Setting.
                Select Case IsEditedOutsideM4Setting
                Case ThreeStateType.Yes
                    rtn = True
                Case ThreeStateType.No
                    rtn = False
                Case Else
                    rtn = DataModel.IsEditedOutsideM4
                End Select
                Return rtn
            End Get
        End Property

        <IgnoreDataMember()>
        <System.ComponentModel.Browsable(False)>
        Public ReadOnly Property ParentAccessNodes As Dictionary(Of AccessRootNode, DataRootNode)
            Get
                ' Created on first access, so the map exists even after deserialization, which
                ' never restores it.
                If _ParentAccessNodes Is Nothing Then
                    _ParentAccessNodes = New Dictionary(Of AccessRootNode, DataRootNode)
                End If
                Return _ParentAccessNodes
            End Get
        End Property

        ''' <summary>
        ''' Records the access node once. A second call with the same access node returns False
        ''' without touching the base parent list; otherwise the result of the single-argument
        ''' overload is returned.
        ''' </summary>
        Public Overloads Function TryAddParentNode(dataRootNode As DataRootNode, accessRootNode As AccessRootNode) As Boolean
            If ParentAccessNodes.ContainsKey(accessRootNode) Then
                Return False
            Else
                ParentAccessNodes.Add(accessRootNode, dataRootNode)
                Return TryAddParentNode(dataRootNode)
            End If

        End Function

        ''' <summary>
        ''' Drops the access node, then keeps the base parent link while any other access node still
        ''' maps to the same parent. For example, with A1 and A2 both leading to P, removing A1
        ''' returns False and only removing A2 calls the single-argument overload. An access node
        ''' not in the map returns False.
        ''' </summary>
        Public Overloads Function TryRemoveParentNode(dataRootNode As DataRootNode, accessRootNode As AccessRootNode) As Boolean
            If ParentAccessNodes.ContainsKey(accessRootNode) Then
                ParentAccessNodes.Remove(accessRootNode)
                For Each n In ParentAccessNodes
                    If n.Value Is dataRootNode Then Return False
                Next
                Return TryRemoveParentNode(dataRootNode)
            End If
            Return False
        End Function

        <IgnoreDataMember()>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.Category("DataRootNode")>
        <System.ComponentModel.Description("Foreign key rule for updates. Inherits value from DataModel if not set. NOTE: Foreign keys are set on IDFields only. The data type of these fields is GUID. They can not be updated in M4 standard component and functions and usually there is no reason to do so. For this the ForeignKeyUpdateRule should be set to None, unless you plan for any reason to do updates on IDFields.")>
        Public Overrides ReadOnly Property ForeignKeyUpdateRule As ForeignKey
            Get

                Dim rtn As ForeignKey
                ' Explicit None, Cascade or Restricted is mapped one to one; any other
                ' ForeignKeyUpdateDefinition inherits the DataModel rule.
                Select Case ForeignKeyUpdateDefinition
                Case ForeignKeyDefinition.None
                    rtn = ForeignKey.None
                Case ForeignKeyDefinition.Cascade
                    rtn = ForeignKey.Cascade
                Case ForeignKeyDefinition.Restricted
                    rtn = ForeignKey.Restricted
                Case Else
                    rtn = DataModel.ForeignKeyUpdateRule
                End Select
                Return rtn

            End Get
        End Property

        <IgnoreDataMember()>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.Category("DataRootNode")>
        <System.ComponentModel.Description("Delete rule defined for foreign key.")>
        Public Overrides ReadOnly Property ForeignKeyDeleteRule As ForeignKey
            Get
                Dim rtn As ForeignKey
                ' Same mapping as the update rule, with its own fallback to
                ' DataModel.ForeignKeyDeleteRule.
                Select Case ForeignKeyDeleteDefinition
                Case ForeignKeyDefinition.None
                    rtn = ForeignKey.None
                Case ForeignKeyDefinition.Cascade
                    rtn = ForeignKey.Cascade
                Case ForeignKeyDefinition.Restricted
                    rtn = ForeignKey.Restricted
                Case Else
                    rtn = DataModel.ForeignKeyDeleteRule
                End Select
                Return rtn
            End Get
        End Property

        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.Category("DataRootNode")>
        <System.ComponentModel.Description("DB definition used for this DataRootNode. Returns DBDefinition of DBDefinitionInfo or DBDefinition of DataModel if DBDefinitionInfo is empty.")>
        <System.ComponentModel.ReadOnly(True)>
        <IgnoreDataMember()>
        Public Overrides ReadOnly Property DBDefinition As DBDefinition
            Get
                ' Only DefinitionGuid decides the fallback; nothing else in DBDefinitionInfo is
                ' looked at.
                If Not DBDefinitionInfo.DefinitionGuid.HasValue Then
                    Return DataModel.DBDefinition
                Else
                    Return DBDefinitionInfo.DBDefinition
                End If
            End Get
        End Property

        ''' <summary>
        ''' Keyed by access root node, so each access node contributes at most one parent, while
        ''' several keys may share the same parent.
        ''' </summary>
        Private _ParentAccessNodes As Dictionary(Of AccessRootNode, DataRootNode)
        Private _DataModel As DataModel

    End Class
End Namespace
