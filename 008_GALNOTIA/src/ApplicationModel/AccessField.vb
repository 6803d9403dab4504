' Defines one field of an access node in the application model. It wraps a DataField and adds
' access-level settings: a custom key, header and search flags, order-by positions, permits, a
' root permission, a selection list, validations and data-type-specific properties. Permission
' questions go first to the field's own Permits and, when those return no value, to the parent
' AccessNode; the permission tree strings follow the same chain. Changes in the wrapped DataField,
' Permits, SelectionList, Validations and AccessDataProperties are relayed as this object's own
' property changes. Parts are created lazily, and private Data properties hand them to the
' serializer only when they hold something.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes
Imports GALNOTIA.DataAdapter
Imports GALNOTIA.EmployModel
Imports GALNOTIA.Tools

Namespace ApplicationModel

    ''' <summary>
    ''' Only DataMember members are written. The public Permits, AccessPermission, Validations and
    ''' AccessDataProperties are IgnoreDataMember and reach the contract only through their private
    ''' Data twins, which return Nothing when empty so that EmitDefaultValue False leaves them out.
    ''' </summary>
    <DataContract>
    Public Class AccessField : Inherits AppModelItem : Implements ISelectionListField

        ''' <summary>
        ''' The node goes to the base class and is also kept in ParentNode, which the permission
        ''' methods and permission trees fall back to. ParentNode is IgnoreDataMember, so
        ''' deserialization does not restore it.
        ''' </summary>
        Public Sub New(dataField As DataField, node As AccessNode)
            MyBase.New(node)
            ParentNode = node
            Me.DataField = dataField
        End Sub

        <Browsable(False)> <IgnoreDataMember> Public Overrides ReadOnly Property Header As String
            Get
                ' Nothing and "" both compare equal to "" in VB, so an unset Title falls back to
                ' the field's header; Title Nothing with DataField.Header "Phone" gives "Phone",
                ' while Title "Mobile" gives "Mobile".
                If Title <> "" Then
                    Return Title
                Else
                    Return DataField.Header
                End If
            End Get
        End Property

        ''' <summary>
        ''' Declared WithEvents, so each assignment through the DataField setter, including one made
        ''' by the serializer, attaches OnDataFieldPropertyChanged to the new field and detaches it
        ''' from the old one.
        ''' </summary>
        Dim WithEvents _DataField As DataField
        <DataMember> <Browsable(True)> <Category("AccessField")> <Description("DataField to which is given access.")> <ExpandableObject> Public Property DataField As DataField
            Get
                Return _DataField
            End Get
            Set(value As DataField)
                _DataField = value
                RaisePropertyChanged("DataField")
            End Set
        End Property
        ''' <summary>
        ''' Translates changes of the wrapped DataField into the names of this object's dependent
        ''' properties, so that bound views refresh Header, AccessKey and the access properties when
        ''' the field changes underneath them.
        ''' </summary>
        Private Sub OnDataFieldPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _DataField.PropertyChanged
            Select Case e.PropertyName
                Case "Header"
                    RaisePropertyChanged("Header")
                Case "ColumnName"
                    RaisePropertyChanged("AccessKey")
                Case "DataProperties"
                    ' The cached access properties were built for the old data properties, so the
                    ' cache is dropped and the next read of AccessDataProperties builds a new
                    ' instance chosen by DataType.
                    _AccessDataProperties = Nothing
                    RaisePropertyChanged("AccessDataProperties")
                Case "DefaultValue"
                    RaisePropertyChanged("DataField.DefaultValue")
            End Select
        End Sub

        <IgnoreDataMember> <Browsable(False)> Public Property ParentNode As AccessNode

        Dim _CustomKey As String
        <DataMember(EmitDefaultValue:=False)> <Browsable(True)> <Category("AccessField")> <Description("Default key is DataField.ColumnName. Set a custom key if your access node contains multiple access fields for the same DataField.")> Public Property CustomKey As String
            Get
                Return _CustomKey
            End Get
            Set(value As String)
                _CustomKey = value
                RaisePropertyChanged("CustomKey")
                ' AccessKey is derived from CustomKey, so listeners of AccessKey are notified as
                ' well.
                RaisePropertyChanged("AccessKey")
            End Set
        End Property

        <IgnoreDataMember> <Browsable(True)> <Category("AccessField")> <[ReadOnly](True)> <Description("AccessKey is used to identify an AccessField.")> Public ReadOnly Property AccessKey As String
            Get
                ' An unset key is either Nothing or "": with CustomKey unset and ColumnName
                ' "Phone" the key is "Phone"; with CustomKey "Phone2" it is "Phone2".
                If CustomKey = "" Then
                    Return DataField.ColumnName
                Else
                    Return CustomKey
                End If
            End Get
        End Property

        Dim _IsHeaderField As Boolean
        <DataMember(EmitDefaultValue:=False)> <Browsable(True)> <Category("AccessField")> <Description("Set to true to include field value in record header.")> Public Property IsHeaderField As Boolean
            Get
                Return _IsHeaderField
            End Get
            Set(value As Boolean)
                _IsHeaderField = value
                RaisePropertyChanged("IsHeaderField")
            End Set
        End Property
        Dim _IsSearchResultField As Boolean
        <DataMember(EmitDefaultValue:=False)> <Browsable(True)> <Category("AccessField")> <Description("Set to true to include field in automatically generated result tables.")> Public Property IsSearchResultField As Boolean
            Get
                Return _IsSearchResultField
            End Get
            Set(value As Boolean)
                _IsSearchResultField = value
                RaisePropertyChanged("IsSearchResultField")
            End Set
        End Property
        Dim _IsPhoneNumber As Boolean
        <DataMember(EmitDefaultValue:=False)> <Browsable(True)> <Category("AccessField")> <Description("Set to true to use phone number field template in automatically generated controls.")> Public Property IsPhoneNumber As Boolean
            Get
                Return _IsPhoneNumber
            End Get
            Set(value As Boolean)
                _IsPhoneNumber = value
                RaisePropertyChanged("IsPhoneNumber")
            End Set
        End Property
        Dim _IsPhoneSearchNumber As Boolean
        <DataMember(EmitDefaultValue:=False)> <Browsable(True)> <Category("AccessField")> <Description("Set to true to include field in searches on new voice calls.")> Public Property IsPhoneSearchNumber As Boolean
            Get
                Return _IsPhoneSearchNumber
            End Get
            Set(value As Boolean)
                _IsPhoneSearchNumber = value
                RaisePropertyChanged("IsPhoneSearchNumber")
            End Set
        End Property
        Dim _orderByPositionProperties As IntegerProperties
        <IgnoreDataMember> Private ReadOnly Property OrderByPositionProperties As IntegerProperties
            Get
                ' Shared by both order-by setters and built on first use: null is allowed,
                ' otherwise the bounds are 0 to 99.
                If _orderByPositionProperties Is Nothing Then
                    _orderByPositionProperties = New IntegerProperties
                    _orderByPositionProperties.NotNull = False
                    _orderByPositionProperties.MinValue = 0
                    _orderByPositionProperties.MaxValue = 99
                End If
                Return _orderByPositionProperties
            End Get

        End Property

        Dim _SearchOrderByPosition As Nullable(Of Integer)
        <DataMember(EmitDefaultValue:=False)> <Browsable(True)> <Category("AccessField")> <Description("Set order by position to add field to order by statement for automatically generated result tables. Each order by field must have a different position.")> Public Property SearchOrderByPosition As Nullable(Of Integer)
            Get
                Return _SearchOrderByPosition
            End Get
            Set(value As Nullable(Of Integer))
                ' The value is passed through the 0 to 99, null-allowed check before it is stored.
                ' Whether other fields already use the same position is not checked here.
                OrderByPositionProperties.Test(value, False)
                _SearchOrderByPosition = value
                RaisePropertyChanged("SearchOrderByPosition")
            End Set
        End Property

        Dim _ExportOrderByPosition As Nullable(Of Integer)
        <DataMember(EmitDefaultValue:=False)> <Browsable(True)> <Category("AccessField")> <Description("Set order by position to add field to order by statement for automatically generated export tables. Each order by field must have a different position.")> Public Property ExportOrderByPosition As Nullable(Of Integer)
            Get
                Return _ExportOrderByPosition
            End Get
            Set(value As Nullable(Of Integer))
                ' Same check as SearchOrderByPosition, applied to a separately stored value.
                OrderByPositionProperties.Test(value, False)
                _ExportOrderByPosition = value
                RaisePropertyChanged("ExportOrderByPosition")
            End Set
        End Property

        ''' <summary>
        ''' Collects the current permit titles in collection order; AddNewPermit uses them to derive
        ''' a default name.
        ''' </summary>
        Public Function GetPermitTitles() As List(Of String)
            Dim list As New List(Of String)
            For Each permitItem As Permit In Permits
                list.Add(permitItem.Title)
            Next
            Return list
        End Function

        Public Function AddNewPermit() As Permit
            ' The default name is derived by StringFunctions.GetIndexedName from the "Permit "
            ' prefix and the titles already present.
            Dim permitName As String = Tools.StringFunctions.GetIndexedName("Permit ", GetPermitTitles)
            Return AddNewPermit(permitName)
        End Function
        ''' <summary>
        ''' The new permit is constructed with ParentNode rather than this field. Adding it raises
        ''' CollectionChanged, which OnPermitsCollectionChanged re-raises as a Permits change.
        ''' </summary>
        Public Function AddNewPermit(title As String) As Permit
            Dim newPermit As New Permit(ParentNode)
            newPermit.Title = title
            Permits.Add(newPermit)
            Return newPermit
        End Function

        ''' <summary>
        ''' Serializer view of Permits. A missing or empty collection returns Nothing so it is not
        ''' written. The setter assigns the WithEvents field directly, which attaches the
        ''' collection-changed handler to the deserialized collection.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False)> <Browsable(False)> Private Property PermitsData() As Permits
            Get
                If _Permits Is Nothing Then Return Nothing
                If _Permits.Count = 0 Then Return Nothing
                Return _Permits
            End Get
            Set(value As Permits)
                _Permits = value
            End Set
        End Property

        Dim WithEvents _Permits As Permits
        <IgnoreDataMember> <Category("AccessField")> <Browsable(False)> Public ReadOnly Property Permits As Permits
            Get
                ' Created on first use, since the field stays Nothing when no PermitsData was
                ' stored or set.
                If _Permits Is Nothing Then
                    _Permits = New Permits
                End If
                Return _Permits
            End Get
        End Property
        Private Sub OnPermitsCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _Permits.CollectionChanged
            RaisePropertyChanged("Permits")
        End Sub

        ''' <summary>
        ''' Left out of the stored data when no permission object exists or its type is
        ''' PermissionType.None, so an untouched root permission is not written. The setter notifies
        ''' listeners under the AccessPermission name.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False)> <Browsable(False)> Private Property AccessPermissionData As RootPermission
            Get
                If _AccessPermission Is Nothing Then Return Nothing
                If _AccessPermission.PermissionType = PermissionType.None Then Return Nothing
                Return _AccessPermission
            End Get
            Set(value As RootPermission)
                _AccessPermission = value
                RaisePropertyChanged("AccessPermission")
            End Set
        End Property

        Dim _AccessPermission As RootPermission
        <IgnoreDataMember> <Browsable(True)> <Category("AccessField")> <Description("If AccessPermission is not granted this field it is excluded from any access. All other permission settings are discarded.")> <ExpandableObject()> Public ReadOnly Property AccessPermission As RootPermission
            Get
                ' Created lazily with this field as its owner.
                If _AccessPermission Is Nothing Then
                    _AccessPermission = New RootPermission(Me)
                End If
                Return _AccessPermission
            End Get
        End Property

        ''' <summary>
        ''' Field-level permits decide first, and a Nothing result hands the question to the parent
        ''' node. For example, if Permits.HasPermission(Read) returns False, the field is unreadable
        ''' whatever the node says; if it returns Nothing, the node's answer is used.
        ''' </summary>
        Public Overridable Function ProcessPermission(process As ProcessType) As Boolean

            Dim fieldPermitResult As Boolean? = Permits.HasPermission(process)
            If fieldPermitResult.HasValue Then
                Return fieldPermitResult.Value
            Else
                Return ParentNode.ProcessPermission(process)
            End If

        End Function

        ''' <summary>
        ''' Same field-then-node order, with the employ row passed on to both levels.
        ''' </summary>
        Public Overridable Function ProcessPermission(employRow As EmployRow, process As ProcessType) As Boolean

            Dim fieldPermitResult As Boolean? = Permits.HasPermission(employRow, process)
            If fieldPermitResult.HasValue Then
                Return fieldPermitResult.Value
            Else
                Return ParentNode.ProcessPermission(employRow, process)
            End If

        End Function

        ''' <summary>
        ''' Variant that takes two nullable flags instead of a row; both are forwarded unchanged to
        ''' Permits and, when needed, to the parent node.
        ''' </summary>
        Public Overridable Function ProcessPermission(isNewRow As Boolean?, currectM4User As Boolean?, process As ProcessType) As Boolean

            Dim fieldPermitResult As Boolean? = Permits.HasPermission(isNewRow, currectM4User, process)
            If fieldPermitResult.HasValue Then
                Return fieldPermitResult.Value
            Else
                Return ParentNode.ProcessPermission(isNewRow, currectM4User, process)
            End If

        End Function

        ''' <summary>
        ''' These wrappers only fix the ProcessType. Each one goes through the same field-then-node
        ''' resolution in ProcessPermission.
        ''' </summary>
        Public Function ReadPermission() As Boolean
            Return ProcessPermission(ProcessType.Read)
        End Function
        Public Function ReadPermission(isNewRow As Boolean?, currectM4User As Boolean?) As Boolean
            Return ProcessPermission(isNewRow, currectM4User, ProcessType.Read)
        End Function
        Public Function ReadPermission(employRow As EmployRow) As Boolean
            Return ProcessPermission(employRow, ProcessType.Read)
        End Function
        Public Function WritePermission(employRow As EmployRow) As Boolean
            Return ProcessPermission(employRow, ProcessType.Write)
        End Function
        Public Function ExportPermission() As Boolean
            Return ProcessPermission(ProcessType.Export)
        End Function
        Public Function ExportPermission(employRow As EmployRow) As Boolean
            Return ProcessPermission(employRow, ProcessType.Export)
        End Function
        Public Function HistoryPermission(employRow As EmployRow) As Boolean
            Return ProcessPermission(employRow, ProcessType.History)
        End Function

        <IgnoreDataMember> <Browsable(True)> <Category("PermissionTree")> <Description("Shows all access tree items with read permission that might be applied on runtime. If multiple items are displayed, only the last one is without conditions, while the preceding ones might not meet runtime conditions.")> Public Overridable ReadOnly Property ReadPermissionTree As String
            Get
                ' Undefined hands over entirely to the node. Defined stops at this field.
                ' DefinedWithConditions lists this field and then the node's chain, because the
                ' conditional entry may not hold at runtime. With Header "Phone", a conditional
                ' read permit of type T and a node tree string N, the result is "Phone (T), N".
                Dim fieldReadTreeType = Permits.IsDefinedType(ProcessType.Read)
                Select Case fieldReadTreeType
                    Case IsDefinedType.Undefined
                        Return ParentNode.ReadPermissionTree
                    Case IsDefinedType.Defined
                        Return Header & " (" & Permits.DefinedPermissionType(ProcessType.Read).ToString & ")"
                    Case IsDefinedType.DefinedWithConditions
                        Return Header & " (" & Permits.DefinedPermissionType(ProcessType.Read).ToString & "), " & ParentNode.ReadPermissionTree
                    Case Else
                        ' Any IsDefinedType outside the three handled cases raises an exception
                        ' instead of returning a tree string.
                        Throw New Exception("Unexpected IsDefinedType: " & fieldReadTreeType.ToString)
                End Select
            End Get
        End Property
        <IgnoreDataMember> <Browsable(True)> <Category("PermissionTree")> <Description("Shows all access tree items with write permission that might be applied on runtime. If multiple items are displayed, only the last one is without conditions, while the preceding ones might not meet runtime conditions.")> Public Overridable ReadOnly Property WritePermissionTree As String
            Get
                ' Same three-way rule as ReadPermissionTree, applied to ProcessType.Write.
                Dim fieldWriteTreeType = Permits.IsDefinedType(ProcessType.Write)
                Select Case fieldWriteTreeType
                    Case IsDefinedType.Undefined
                        Return ParentNode.WritePermissionTree
                    Case IsDefinedType.Defined
                        Return Header & " (" & Permits.DefinedPermissionType(ProcessType.Write).ToString & ")"
                    Case IsDefinedType.DefinedWithConditions
                        Return Header & " (" & Permits.DefinedPermissionType(ProcessType.Write).ToString & "), " & ParentNode.WritePermissionTree
                    Case Else
                        Throw New Exception("Unexpected IsDefinedType: " & fieldWriteTreeType.ToString)
                End Select
            End Get
        End Property
        <IgnoreDataMember> <Browsable(True)> <Category("PermissionTree")> <Description("Shows all access tree items with export permission that might be applied on runtime. If multiple items are displayed, only the last one is without conditions, while the preceding ones might not meet runtime conditions.")> Public Overridable ReadOnly Property ExportPermissionTree As String
            Get
                ' Same three-way rule, applied to ProcessType.Export.
                Dim fieldExportTreeType = Permits.IsDefinedType(ProcessType.Export)
                Select Case fieldExportTreeType
                    Case IsDefinedType.Undefined
                        Return ParentNode.ExportPermissionTree
                    Case IsDefinedType.Defined
                        Return Header & " (" & Permits.DefinedPermissionType(ProcessType.Export).ToString & ")"
                    Case IsDefinedType.DefinedWithConditions
                        Return Header & " (" & Permits.DefinedPermissionType(ProcessType.Export).ToString & "), " & ParentNode.ExportPermissionTree
                    Case Else
                        Throw New Exception("Unexpected IsDefinedType: " & fieldExportTreeType.ToString)
                End Select
            End Get
        End Property
        <IgnoreDataMember> <Browsable(True)> <Category("PermissionTree")> <Description("Shows all access tree items with history permission that might be applied on runtime. If multiple items are displayed, only the last one is without conditions, while the preceding ones might not meet runtime conditions.")> Public Overridable ReadOnly Property HistoryPermissionTree As String
            Get
                ' Same three-way rule, applied to ProcessType.History.
                Dim fieldHistoryTreeType = Permits.IsDefinedType(ProcessType.History)
                Select Case fieldHistoryTreeType
                    Case IsDefinedType.Undefined
                        Return ParentNode.HistoryPermissionTree
                    Case IsDefinedType.Defined
                        Return Header & " (" & Permits.DefinedPermissionType(ProcessType.History).ToString & ")"
                    Case IsDefinedType.DefinedWithConditions
                        Return Header & " (" & Permits.DefinedPermissionType(ProcessType.History).ToString & "), " & ParentNode.HistoryPermissionTree
                    Case Else
                        Throw New Exception("Unexpected IsDefinedType: " & fieldHistoryTreeType.ToString)
                End Select
            End Get
        End Property

        ''' <summary>
        ''' WithEvents, so changes inside the attached list are forwarded by
        ''' OnSelectionListPropertyChanged.
        ''' </summary>
        Dim WithEvents _SelectionList As SelectionList
        <DataMember(EmitDefaultValue:=False)> <Browsable(True)> <Category("AccessField")> <Description("SelectionList attached to this AccessField.")> Public Property SelectionList As SelectionList Implements ISelectionListField.SelectionList
            Get
                Return _SelectionList
            End Get
            Set(value As SelectionList)
                ' Both caches are derived from the list, so they are cleared here and rebuilt from
                ' the new list on the next access.
                _SelectionList = value
                _SelectionItems = Nothing
                _SelectionItemDictionary = Nothing
                RaisePropertyChanged("SelectionList")
            End Set
        End Property
        Private Sub OnSelectionListPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _SelectionList.PropertyChanged
            ' Keeps the original sender and prefixes the inner name; a change named X on the list
            ' is raised here as "SelectionList.X".
            RaisePropertyChanged(sender, "SelectionList." & e.PropertyName)
        End Sub

        Dim _SelectionItems As SelectionItems
        <IgnoreDataMember> <Browsable(False)> Public ReadOnly Property SelectionItems As SelectionItems Implements ISelectionListField.SelectionItems
            Get
                ' Without a list there are no items and nothing is cached. Otherwise the items are
                ' read once through SelectionListReader and reused until SelectionList is set
                ' again.
                If SelectionList Is Nothing Then Return Nothing
                If _SelectionItems Is Nothing Then
                    _SelectionItems = SelectionListReader.ReadSelectionList(SelectionList)
                End If
                Return _SelectionItems
            End Get
        End Property

        Dim _SelectionItemDictionary As Dictionary(Of Object, SelectionItem)
        <IgnoreDataMember> <Browsable(False)> Public ReadOnly Property SelectionItemDictionary As Dictionary(Of Object, SelectionItem)
            Get
                ' Built from SelectionItems on first access and keyed by each item's Value. When
                ' there is no list, the empty dictionary is still cached until SelectionList is
                ' reassigned. Dictionary.Add throws if two items share a Value or if a Value is
                ' Nothing.
                If _SelectionItemDictionary Is Nothing Then
                    _SelectionItemDictionary = New Dictionary(Of Object, SelectionItem)
                    If SelectionItems IsNot Nothing Then
                        For Each item In SelectionItems
                            _SelectionItemDictionary.Add(item.Value, item)
                        Next
                    End If
                End If
                Return _SelectionItemDictionary
            End Get
        End Property

        ''' <summary>
        ''' Overridden only to carry the ISelectionListField.AppModel implementation; the value
        ''' comes unchanged from the base class.
        ''' </summary>
        Public Overrides ReadOnly Property AppModel As AppModel Implements ISelectionListField.AppModel
            Get
                Return MyBase.AppModel
            End Get
        End Property

        Dim WithEvents _Validations As Validations
        <DataMember(EmitDefaultValue:=False)> <Browsable(False)> Private Property ValidationsData As Validations
            Get
                ' An empty Validations is returned as Nothing so it is not written. The setter
                ' assigns the WithEvents field, which attaches the change handler to the
                ' deserialized instance.
                If _Validations IsNot Nothing Then
                    If _Validations.Items.Count = 0 Then Return Nothing
                End If
                Return _Validations
            End Get
            Set(value As Validations)
                _Validations = value
                RaisePropertyChanged("Validations")
            End Set
        End Property
        <IgnoreDataMember> <Browsable(True)> <Category("AccessField")> <Description("ClassDefinition for custom validation. Class must implement IFieldValidation.")> Public ReadOnly Property Validations As Validations
            Get
                ' Created on demand with the "FieldValidation" argument and this field as owner.
                If _Validations Is Nothing Then _Validations = New Validations("FieldValidation", Me)
                Return _Validations
            End Get
        End Property
        <IgnoreDataMember> <Browsable(False)> Public ReadOnly Property SelectedValidations As List(Of IFieldValidation)
            Get
                Dim list As New List(Of IFieldValidation)
                ' Only class definitions with IsDefined set contribute. Each object from GetObject
                ' is cast with CType, so one that does not implement IFieldValidation causes an
                ' InvalidCastException. A new list is built on every read.
                For Each classDef In Validations.ValidationCollection
                    If classDef.IsDefined Then
                        list.Add(CType(classDef.GetObject, IFieldValidation))
                    End If
                Next
                Return list
            End Get
        End Property

        ''' <summary>
        ''' Any property change of the Validations object is raised as a change of Validations,
        ''' keeping the original sender.
        ''' </summary>
        Private Sub OnValidationsCollectionChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _Validations.PropertyChanged
            RaisePropertyChanged(sender, "Validations")
        End Sub

        Dim WithEvents _AccessDataProperties As AccessDataProperties
        <DataMember(EmitDefaultValue:=False)> <Browsable(False)> Private Property AccessDataPropertiesData As AccessDataProperties
            Get
                ' Written only when present and not IsEmpty. Unlike ValidationsData, the setter
                ' raises no notification.
                If _AccessDataProperties IsNot Nothing Then
                    If Not _AccessDataProperties.IsEmpty Then
                        Return _AccessDataProperties
                    End If
                End If
                Return Nothing
            End Get
            Set(value As AccessDataProperties)
                _AccessDataProperties = value
            End Set
        End Property
        <IgnoreDataMember> <Browsable(True)> <Category("AccessField")> <Description("Data type specific properties used on access level.")> <ExpandableObject> Public ReadOnly Property AccessDataProperties As AccessDataProperties
            Get
                If _AccessDataProperties Is Nothing Then
                    ' The type is chosen from DataField.DataType on first access. DateData and
                    ' DateTimeData both get AccessDateProperties, StringData gets
                    ' AccessStringProperties, TimeData gets AccessTimeSpanProperties, and any
                    ' other type gets the base AccessDataProperties. The instance stays cached
                    ' until a DataProperties change on the DataField clears it.
                    Select Case DataField.DataType
                        Case DataType.DateData, DataType.DateTimeData
                            _AccessDataProperties = New AccessDateProperties(Me)
                        Case DataType.StringData
                            _AccessDataProperties = New AccessStringProperties(Me)
                        Case DataType.TimeData
                            _AccessDataProperties = New AccessTimeSpanProperties(Me)
                        Case Else
                            _AccessDataProperties = New AccessDataProperties(Me)
                    End Select
                End If
                Return _AccessDataProperties
            End Get
        End Property
        ''' <summary>
        ''' Nested changes are reported only as a change of AccessDataProperties, without the inner
        ''' property name.
        ''' </summary>
        Private Sub OnAccessDataPropertiesPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _AccessDataProperties.PropertyChanged
            RaisePropertyChanged("AccessDataProperties")
        End Sub

    End Class

End Namespace
