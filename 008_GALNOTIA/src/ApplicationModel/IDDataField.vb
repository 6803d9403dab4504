' Models a data field that links a parent node to a foreign node. Its column name follows the
' foreign node's table name, and it is set mandatory and read-only. Its foreign key update and
' delete rules fall back to the parent node's rules unless set explicitly. Construction and
' deserialization both run Intro, so the flags are set whichever way the object is created.
' IDColumns is created lazily for callers, while a private member reports an empty list as Nothing
' for serialization. Changes to the collection or to the foreign node's table name are forwarded
' as property-change notifications.
Imports System.Runtime.Serialization
Imports System.Collections.ObjectModel

#Region " IDDataField Class"

Namespace ApplicationModel
<DataContract()> 
Public Class IDDataField
    Inherits DataField

    Public Sub New(ByVal fieldNode As DataNode, ByVal foreignNode As DataNode)
        MyBase.New(fieldNode)

        ' Assigning through the property stores into the WithEvents field, which attaches
        ' OnForeignNodePropertyChanged to the given node.
        Me.ForeignNode = foreignNode

        Me.IndexType = ApplicationModel.IndexType.NotUnique 'All fields with suffix M4ID should have NotUnique Indexes

        Intro()
    End Sub

    ''' <summary>
    ''' DataContract deserialization does not run the constructor, so Intro is called here to
    ''' restore the mandatory and read-only flags.
    ''' </summary>
    <OnDeserialized()> _
    Private Sub OnDeserialized(ByVal context As StreamingContext)
        Intro()
    End Sub

    Private Sub Intro()
        Me.IsMandatory = True
        Me.IsReadOnly = True
    End Sub

    ''' <summary>
    ''' Sets or gets the foreign node represented by this IDDataField
    ''' </summary>
    ''' <value></value>
    Private WithEvents _ForeignNode As DataNode
    ''' <summary>
    ''' On deserialization the serializer uses this setter, and assigning the WithEvents field
    ''' attaches the table-name handler to the restored node.
    ''' </summary>
    <DataMember()> _
        <System.ComponentModel.Browsable(True)> _
        <System.ComponentModel.CategoryAttribute("IDDataField")> _
        <System.ComponentModel.ReadOnly(True)> _
        <System.ComponentModel.Description("Node that is attached to parent node by this field.")> _
    <Xceed.Wpf.Toolkit.PropertyGrid.Attributes.ExpandableObject()> _
    Public Property ForeignNode() As DataNode
        Get
            Return Me._ForeignNode
        End Get
        Set(ByVal value As DataNode)
            Me._ForeignNode = value
        End Set
    End Property
    ''' <summary>
    ''' Keeps the column name in step with the foreign node: when its TableName becomes, for
    ''' example, Customer, ColumnName becomes CustomerM4ID and both ColumnName and FullColumnName
    ''' are announced. Any other property change on the foreign node is ignored.
    ''' </summary>
    Private Sub OnForeignNodePropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles _ForeignNode.PropertyChanged
        If e.PropertyName = "TableName" Then
            Me.ColumnName = Me.ForeignNode.TableName & "M4ID"
            Me.RaisePropertyChanged("ColumnName")
            Me.RaisePropertyChanged("FullColumnName")
        End If
    End Sub

    ''' <summary>
    ''' Undefined by default, which makes ForeignKeyUpdateRule defer to the parent node;
    ''' EmitDefaultValue False omits the member when it holds the enum type's default value.
    ''' </summary>
    Private _ForeignKeyUpdateDefinition As ForeignKeyDefinition = ForeignKeyDefinition.Undefined
    <DataMember(EmitDefaultValue:=False)> _
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.CategoryAttribute("IDDataField")> _
    <System.ComponentModel.Description("Can define value of ForeignKey update rule. ForeignKey update rule of ParentNode is used if undefined.")> _
    Public Property ForeignKeyUpdateDefinition As ForeignKeyDefinition
        Get
            Return Me._ForeignKeyUpdateDefinition
        End Get
        Set(ByVal value As ForeignKeyDefinition)
            Me._ForeignKeyUpdateDefinition = value
            ' The notification names ForeignKeyUpdateRule rather than this property, because the
            ' derived rule is what changes; listeners bound to ForeignKeyUpdateDefinition get no
            ' notification from here.
            Me.RaisePropertyChanged("ForeignKeyUpdateRule")
        End Set
    End Property
    ''' <summary>
    ''' Changes to the value of ForeignKeyUpdateRule and ForeignKeyUpdateDefinition are synchronized
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    <IgnoreDataMember()> _
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.CategoryAttribute("IDDataField")> _
    <System.ComponentModel.Description("Foreign key rule for updates. Inherits value from DataNode if not set. " & _
        "NOTE: Foreign keys are set on IDFields only. The data type of these fields is GUID. They can not be updated in GALNOTIA standard component and functions and usually there is no reason to do so. " & _
        "For this the ForeignKeyUpdateRule should be set to None, unless you plan for any reason to do updates on IDFields.")> _
    Public Overridable ReadOnly Property ForeignKeyUpdateRule() As ForeignKey
        Get
            ' Maps an explicit definition onto the matching ForeignKey value; any other
            ' definition, including Undefined, falls through to the parent node's rule. So Cascade
            ' yields Cascade whatever the parent says, while Undefined yields whatever ParentNode
            ' reports.
            Select Case Me._ForeignKeyUpdateDefinition
                Case ForeignKeyDefinition.None : Return ApplicationModel.ForeignKey.None
                Case ForeignKeyDefinition.Cascade : Return ApplicationModel.ForeignKey.Cascade
                Case ForeignKeyDefinition.Restricted : Return ApplicationModel.ForeignKey.Restricted
            End Select

            Return Me.ParentNode.ForeignKeyUpdateRule
        End Get
    End Property

    Private _ForeignKeyDeleteDefinition As ForeignKeyDefinition = ForeignKeyDefinition.Undefined
    <DataMember(EmitDefaultValue:=False)> _
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.CategoryAttribute("IDDataField")> _
    <System.ComponentModel.Description("Can define value of ForeignKey delete rule. ForeignKey delete rule of ParentNode is used if undefined.")> _
    Public Property ForeignKeyDeleteDefinition As ForeignKeyDefinition
        Get
            Return Me._ForeignKeyDeleteDefinition
        End Get
        Set(ByVal value As ForeignKeyDefinition)
            Me._ForeignKeyDeleteDefinition = value
            ' As with the update definition, the notification is raised for the derived
            ' ForeignKeyDeleteRule.
            Me.RaisePropertyChanged("ForeignKeyDeleteRule")
        End Set
    End Property
    ''' <summary>
    ''' Changes to the value of ForeignKeyDeleteRule and ForeignKeyDeleteDefinition are synchronized
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    <IgnoreDataMember()> _
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.CategoryAttribute("IDDataField")> _
    <System.ComponentModel.Description("Defined value for ForeignKey delete rule. ForeignKey delete rule of ParentNode is used if undefined.")> _
    Public Overridable ReadOnly Property ForeignKeyDeleteRule() As ForeignKey
        Get
            ' Same resolution as the update rule: None, Cascade and Restricted are returned
            ' directly, and anything else defers to ParentNode.ForeignKeyDeleteRule.
            Select Case Me._ForeignKeyDeleteDefinition
                Case ForeignKeyDefinition.None : Return ApplicationModel.ForeignKey.None
                Case ForeignKeyDefinition.Cascade : Return ApplicationModel.ForeignKey.Cascade
                Case ForeignKeyDefinition.Restricted : Return ApplicationModel.ForeignKey.Restricted
            End Select

            Return Me.ParentNode.ForeignKeyDeleteRule
        End Get
    End Property

    Public ReadOnly Property HasForeignKey As Boolean
        Get
            ' Both rules are resolved, own or inherited, and only the pair None/None means no
            ' foreign key. For example, update None with an inherited delete Cascade still returns
            ' True.
            If Me.ForeignKeyUpdateRule = ApplicationModel.ForeignKey.None AndAlso Me.ForeignKeyDeleteRule = ApplicationModel.ForeignKey.None Then Return False

            Return True
        End Get
    End Property

    ''' <summary>
    ''' Gets the current collection of IDColumns or creates a new one.
    ''' </summary>
    ''' <value></value>
    Private WithEvents _IDColumns As ObservableCollection(Of IDColumns)
    ''' <summary>
    ''' Serialization goes through this private member, which reports a missing or empty collection
    ''' as Nothing, so it is written as a null entry. After deserialization the field can remain
    ''' Nothing until IDColumns creates it.
    ''' </summary>
    <DataMember(EmitDefaultValue:=True)> _
    <System.ComponentModel.Browsable(False)> _
    Private Property IDColumnsData() As ObservableCollection(Of IDColumns)
        Get
            If Me._IDColumns Is Nothing OrElse Me._IDColumns.Count = 0 Then Return Nothing
            Return Me._IDColumns
        End Get
        Set(ByVal value As ObservableCollection(Of IDColumns))
            ' Assigning the WithEvents field attaches OnIDColumnsCollectionChanged to the incoming
            ' collection.
            Me._IDColumns = value
        End Set
    End Property
    <IgnoreDataMember()> _
    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property IDColumns() As ObservableCollection(Of IDColumns)
        Get
            ' Created on first access so callers never receive Nothing; the new instance is hooked
            ' to the collection-changed handler through the WithEvents field.
            If Me._IDColumns Is Nothing Then Me._IDColumns = New ObservableCollection(Of IDColumns)
            Return Me._IDColumns
        End Get
    End Property
    ''' <summary>
    ''' Every add, remove, replace, move or reset in the collection is reported as a change of the
    ''' IDColumns property; changes inside an item are not observed here.
    ''' </summary>
    Private Sub OnIDColumnsCollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _IDColumns.CollectionChanged
        Me.RaisePropertyChanged("IDColumns")
    End Sub

    ''' <summary>
    ''' The trigger text is stored as given and notified on every assignment, even when the value is
    ''' unchanged.
    ''' </summary>
    <DataMember(EmitDefaultValue:=True)> _
    <System.ComponentModel.Browsable(False)> _
    Public Property CreatedInsertTrigger As String
        Get
            Return Me._CreatedInsertTrigger
        End Get
        Set(ByVal value As String)
            Me._CreatedInsertTrigger = value
            Me.RaisePropertyChanged("CreatedInsertTrigger")
        End Set
    End Property
    Private _CreatedInsertTrigger As String

    <DataMember(EmitDefaultValue:=True)> _
    <System.ComponentModel.Browsable(False)> _
    Public Property CreatedUpdateTrigger As String
        Get
            Return Me._CreatedUpdateTrigger
        End Get
        Set(ByVal value As String)
            Me._CreatedUpdateTrigger = value
            Me.RaisePropertyChanged("CreatedUpdateTrigger")
        End Set
    End Property
    Private _CreatedUpdateTrigger As String

End Class
End Namespace

#End Region ' IDDataField Class
