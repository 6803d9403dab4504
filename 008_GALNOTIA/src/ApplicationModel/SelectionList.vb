' Models a selection list built over a DataNode, and the per-field settings that control how each
' field of the node appears in that list. Constructing a SelectionList creates one SelectionField
' for each field of the node, and each one keeps references to its DataField and to the owning
' list; AddNewSelectionField appends further fields. Header texts fall back from an explicit Title
' to the underlying field or node names, and a DataField's header change is forwarded as the
' SelectionField's own Header notification. The filter and the Fields collection are created on
' demand, and the filter is written out only when it is non-empty. The two image-header flags are
' computed once from the fields and then cached.
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports System.Collections.Specialized
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes
Imports GALNOTIA.EmployModel

Namespace ApplicationModel
''' <summary>
''' Wraps one DataField for a selection list and adds flags that choose whether its value appears in
''' item headers, in result lists, in attached values, or in the sort order.
''' </summary>
<DataContract()>
Public Class SelectionField
    Inherits AppModelItem

    ''' <summary>
    ''' The base constructor also receives the DataField. The DataField property then stores it in
    ''' the WithEvents field, which hooks its PropertyChanged.
    ''' </summary>
    Public Sub New(dataField As DataField, selectionList As SelectionList)
        MyBase.New(dataField)

        Me.SelectionList = selectionList
        Me.DataField = dataField
    End Sub

    ''' <summary>
    ''' Declared WithEvents so the Handles clause below follows whatever DataField is currently
    ''' assigned.
    ''' </summary>
    Private WithEvents _DataField As DataField

    <DataMember, Browsable(True), Category("SelectionField"), Description("Attached DataField of this SelectionField."), ExpandableObject>
    Public Property DataField As DataField
        Get
            Return _DataField
        End Get
        Set(ByVal value As DataField)
            _DataField = value
        End Set
    End Property
    <DataMember, Browsable(False)>
    Public Property SelectionList As SelectionList

    ''' <summary>
    ''' Only Header changes are relayed, because Header of this item falls back to DataField.Header.
    ''' </summary>
    Private Sub OnDataFieldPropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _DataField.PropertyChanged
        If e.PropertyName = "Header" Then
            RaisePropertyChanged("Header")
        End If
    End Sub
    Public Overrides ReadOnly Property Header As String
        Get
            ' For example, Title "Name" gives "Name", while an empty or unset Title gives the
            ' header of the DataField.
            If Title <> "" Then
                Return Title
            End If
            Return DataField.Header
        End Get
    End Property

    <DataMember(EmitDefaultValue:=False), Browsable(True), Category("SelectionField"), Description("Set to true to include field value in header of selection item.")>
    Public Property IsHeaderValue As Boolean
        Get
            Return _IsHeaderValue
        End Get
        Set
            _IsHeaderValue = Value
            RaisePropertyChanged("IsHeaderValue")
        End Set
    End Property
    Private _IsHeaderValue As Boolean
    <DataMember(EmitDefaultValue:=False), Browsable(True), Category("SelectionField"), Description("Set to true to include field value in result lists.")>
    Public Property IsResultListHeaderValue As Boolean
        Get
            Return _IsResultListHeaderValue
        End Get
        Set
            _IsResultListHeaderValue = Value
            RaisePropertyChanged("IsResultListHeaderValue")
        End Set
    End Property
    Private _IsResultListHeaderValue As Boolean
    <DataMember(EmitDefaultValue:=False), Browsable(True), Category("SelectionField"), Description("Title for value in result lists.")>
    Public Property ResultListTitle As String
        Get
            Return _ResultListTitle
        End Get
        Set
            _ResultListTitle = Value
            RaisePropertyChanged("ResultListTitle")
        End Set
    End Property
    Private _ResultListTitle As String
    <DataMember(EmitDefaultValue:=False), Browsable(True), Category("SelectionField"), Description("Set to true to include field value in attached values of selection item. Attached values are used for custom programming.")>
    Public Property IsAttachedValue As Boolean
        Get
            Return _IsAttachedValue
        End Get
        Set
            _IsAttachedValue = Value
            RaisePropertyChanged("IsAttachedValue")
        End Set
    End Property
    Private _IsAttachedValue As Boolean
    <DataMember(EmitDefaultValue:=False), Browsable(True), Category("SelectionField"), Description("Set to true to sort selection items by field value.")>
    Public Property IsOrderValue As Boolean
        Get
            Return _IsOrderValue
        End Get
        Set
            _IsOrderValue = Value
            RaisePropertyChanged("IsOrderValue")
        End Set
    End Property
    Private _IsOrderValue As Boolean

    Private _DataFilter As DataFilter
    <DataMember(EmitDefaultValue:=False), Browsable(False)>
    Private Property DataFilterData As DataFilter
        Get
            ' An empty filter is returned as Nothing, which EmitDefaultValue False leaves out of
            ' the serialized data.
            If _DataFilter Is Nothing OrElse _DataFilter.IsEmpty Then
                Return Nothing
            End If
            Return _DataFilter
        End Get
        Set
            _DataFilter = Value
        End Set
    End Property
    <IgnoreDataMember, Browsable(True), Category("SelectionField"), Description("Filter properties used to filter selection table. Set this filter to exclude records from the selection table."), ExpandableObject>
    Public ReadOnly Property DataFilter As DataFilter
        Get
            ' The filter is created against this item's DataField. Reading the property creates it
            ' even if it stays empty, and it is still omitted on save.
            If _DataFilter Is Nothing Then
                _DataFilter = New DataFilter(DataField)
            End If
            Return _DataFilter
        End Get
    End Property

End Class

''' <summary>
''' Holds the selection settings for one DataNode inside a SelectionLists container, with one
''' SelectionField for each relevant field.
''' </summary>
<DataContract()>
Public Class SelectionList
    Inherits AppModelItem

    Public Sub New(dataNode As DataNode, selectionLists As SelectionLists)
        MyBase.New(dataNode)

        ' The two null checks run after the base constructor has already received dataNode.
        If dataNode Is Nothing Then Throw New ArgumentNullException("dataNode")
        If selectionLists Is Nothing Then Throw New ArgumentNullException("selectionLists")

        Me.DataNode = dataNode
        Me.SelectionLists = selectionLists
        ' This runs after DataNode is set, and each field of the node becomes a SelectionField
        ' that points back to this list.
        AddSelectionFields(dataNode)
    End Sub

    <DataMember, Browsable(False)>
    Public Property SelectionLists As SelectionLists

    Private _DataNode As DataNode
    <DataMember, Browsable(True), Category("SelectionList"), Description("DataNode for this SelectionList."), ExpandableObject>
    Public Property DataNode As DataNode
        Get
            Return _DataNode
        End Get
        Set(ByVal value As DataNode)
            _DataNode = value
            RaisePropertyChanged("DataNode")
        End Set
    End Property
    Private _ValueField As DataField
    <DataMember(EmitDefaultValue:=False), Browsable(True), Category("SelectionList"), Description("ValueField of this SelectionList.")>
    Public Property ValueField As DataField
        Get
            ' A value field that has no parent node is attached to this list's DataNode the first
            ' time it is read.
            If _ValueField IsNot Nothing AndAlso _ValueField.ParentNode Is Nothing Then
                _ValueField.ParentNode = DataNode
            End If
            Return _ValueField
        End Get
        Set(value As DataField)
            _ValueField = value
            RaisePropertyChanged("ValueField")
        End Set
    End Property
    Private WithEvents _Fields As SelectionFields
    <DataMember, Browsable(False)>
    Public Property Fields As SelectionFields
        Get
            ' Created on demand so that Fields is never Nothing, even when no collection was
            ' assigned or deserialized.
            If _Fields Is Nothing Then
                _Fields = New SelectionFields
            End If
            Return _Fields
        End Get
        Set
            ' Assigning a new collection moves the WithEvents CollectionChanged handler to that
            ' collection.
            _Fields = Value
            RaisePropertyChanged("Fields")
        End Set
    End Property

    Private Sub AddSelectionFields(dataNode As DataNode)
        For Each nodeField As DataField In dataNode.Fields
            Dim newField = New SelectionField(nodeField, Me)
            Fields.Add(newField)
        Next
    End Sub

    ''' <summary>
    ''' Builds a field linked to this list, appends it to Fields and returns it, so the caller can
    ''' set its flags.
    ''' </summary>
    Public Function AddNewSelectionField(dataField As DataField) As SelectionField
        Dim newField As SelectionField = New SelectionField(dataField, Me)
        Fields.Add(newField)
        Return newField
    End Function
    ''' <summary>
    ''' Adding or removing items is reported as a Fields property change, so bindings to Fields
    ''' refresh.
    ''' </summary>
    Private Sub OnFieldsCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles _Fields.CollectionChanged
        RaisePropertyChanged("Fields")
    End Sub

    Public Overrides ReadOnly Property Header As String
        Get
            ' Fallback order is Title, then DataNode.Title, then DataNode.TableName. For example,
            ' with no titles and a table named Orders, the header is Orders.
            If Title <> "" Then
                Return Title
            End If
            If DataNode.Title <> "" Then
                Return DataNode.Title
            End If
            Return DataNode.TableName
        End Get
    End Property

    <DataMember(EmitDefaultValue:=False), Browsable(True), Category("SelectionList"), Description("Template for list header. List fields marked as IsHeaderField can be used in template with syntax [FieldKey].")>
    Public Property HeaderTemplate As String
        Get
            Return _HeaderTemplate
        End Get
        Set
            _HeaderTemplate = Value
            RaisePropertyChanged("HeaderTemplate")
        End Set
    End Property
    Private _HeaderTemplate As String
    <IgnoreDataMember, Browsable(False)>
    Public ReadOnly Property HasImageHeader As Boolean
        Get
            ' A Nullable Boolean caches the scan, with Nothing meaning not yet computed. The first
            ' read stores True at the first header-value field whose DataType is ImagePathData, or
            ' False otherwise, and later reads return that stored value.
            If _HasImageHeader Is Nothing Then
                _HasImageHeader = False
                For Each item As SelectionField In Fields
                    If item.IsHeaderValue AndAlso item.DataField.DataType = DataType.ImagePathData Then
                        _HasImageHeader = True
                        Exit For
                    End If
                Next
            End If
            Return _HasImageHeader.Value
        End Get
    End Property
    Private _HasImageHeader As Boolean?
    <IgnoreDataMember, Browsable(False)>
    Public ReadOnly Property HasResultImageHeader As Boolean
        Get
            ' Works like the HasImageHeader scan, but only over fields marked for result lists.
            If _HasResultImageHeader Is Nothing Then
                _HasResultImageHeader = False
                For Each item As SelectionField In Fields
                    If item.IsResultListHeaderValue AndAlso item.DataField.DataType = DataType.ImagePathData Then
                        _HasResultImageHeader = True
                        Exit For
                    End If
                Next
            End If
            Return _HasResultImageHeader.Value
        End Get
    End Property
    Private _HasResultImageHeader As Boolean?

End Class

End Namespace
