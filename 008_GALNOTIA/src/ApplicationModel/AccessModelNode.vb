' Configures one node of an access model: its search parameter fields, its search options and open
' locking, and its own search reader and export adapter, which fall back to the owning AccessModel
' when the node leaves them unset. Permission checks ask the node's Permits first and defer to
' AccessModel only when Permits gives no answer. The permission tree strings describe that same
' chain. Optional parts are created lazily on first read, and private *Data properties hand them
' to the serializer, returning Nothing when they are empty. Changes inside nested collections and
' class definitions are raised again as property changes of this node, and AccessModelNodes finds
' a node by its AccessKey.
Imports System.Data
Imports System.Data.Common
Imports Newtonsoft.Json
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports GALNOTIA.DBInterface
Imports GALNOTIA.Types
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports Xceed.Wpf.Toolkit

Namespace ApplicationModel

    <DataContract()> _
    Public Class AccessModelNode
        Inherits AccessRootNode

        ''' <summary>
        ''' Both models go straight to the base class, and no local state is set up here; the search
        ''' parameters, export adapter and search reader are created on first read instead.
        ''' </summary>
        Public Sub New(ByVal accessModel As AccessModel, dataRootNode As DataRootNode)
            MyBase.New(accessModel, dataRootNode)
        End Sub

#Region "Properties"

        Private _MultipleSearchRule As MultipleSearchRule

        <DataMember(EmitDefaultValue:=False)> _
        <Browsable(True)> _
        <Category("AccessModelNode")> _
        <Description("Rule applied when searching while results for this search are already open.")> _
        Public Property MultipleSearchRule As MultipleSearchRule
            Get
                Return _MultipleSearchRule
            End Get
            Set(value As MultipleSearchRule)
                ' Each assignment raises a change notification, even when the value is the same as
                ' before.
                _MultipleSearchRule = value
                RaisePropertyChanged("MultipleSearchRule")
            End Set
        End Property

        Private _UseOpenLock As Boolean

        <DataMember(EmitDefaultValue:=False)> _
        <Browsable(True)> _
        <Category("AccessModelNode")> _
        <Description("Defines if records of this AccessModelNode can only be opened by one user at the same time.")> _
        Public Property UseOpenLock As Boolean
            Get
                Return _UseOpenLock
            End Get
            Set(value As Boolean)
                ' Stored as the node's own flag; nothing in this class reads it back, and the
                ' owning AccessModel is not consulted for it.
                _UseOpenLock = value
                RaisePropertyChanged("UseOpenLock")
            End Set
        End Property

        <IgnoreDataMember()> _
        <Browsable(True)> _
        <Category("AccessModelNode")> _
        <Description("Definition if records without field values or all fields set to default values are written to database.")> _
        <[ReadOnly](True)> _
        Public Overrides ReadOnly Property WriteEmptyRecords As Boolean
            Get
                ' The three-state setting overrides only when it is explicit: Yes gives True and
                ' No gives False. Any other value defers to AccessModel.WriteEmptyRecords. For
                ' example, with the setting No and the model set to True, the result is False.
                Select Case WriteEmptyRecordsSetting
                    Case ThreeStateType.Yes
                        Return True
                    Case ThreeStateType.No
                        Return False
                    Case Else
                        Return Me.AccessModel.WriteEmptyRecords
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Fields that are used as Parameters in Search.
        ''' </summary>
        Private WithEvents _SearchParameters As SearchParameterFields

        <IgnoreDataMember()> _
        <Browsable(False)> _
        Public ReadOnly Property SearchParameters As SearchParameterFields
            Get
                ' Created on first read, so callers never see Nothing. Because the field is
                ' declared WithEvents, assigning it here also attaches
                ' OnSearchParametersCollectionChanged.
                If _SearchParameters Is Nothing Then
                    _SearchParameters = New SearchParameterFields
                End If
                Return _SearchParameters
            End Get
        End Property

        ''' <summary>
        ''' Only read by the search that builds the WHERE clause; with False, every parameter must
        ''' match.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False)> _
        <Browsable(True)> _
        <Category("AccessModelNode")> _
        <Description("Set to true if one matching search parameter is sufficient. Search parameters are joined with 'OR' in 'WHERE' clause.")> _
        Property UseOrForSearchParameters As Boolean

        ''' <summary>
        ''' Collection of fields used as search criteria.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False)> _
        <Browsable(False)> _
        Private Property SearchParametersData As SearchParameterFields
            Get
                ' The serializer sees Nothing for a missing or empty collection, so
                ' EmitDefaultValue:=False keeps empty search parameters out of the stored data.
                If _SearchParameters Is Nothing OrElse _SearchParameters.Count = 0 Then
                    Return Nothing
                Else
                    Return _SearchParameters
                End If
            End Get
            Set(ByVal value As SearchParameterFields)
                ' Used when the node is read back from stored data; the WithEvents field hooks the
                ' collection handler, but no PropertyChanged is raised here.
                _SearchParameters = value
            End Set
        End Property

        ''' <summary>
        ''' Any add, remove, replace or reset in the collection is reported as a change of the whole
        ''' SearchParameters property.
        ''' </summary>
        Private Sub OnSearchParametersCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles _SearchParameters.CollectionChanged
            RaisePropertyChanged("SearchParameters")
        End Sub

#End Region

#Region "AppModelItem"

        <IgnoreDataMember()> _
        <Browsable(False)> _
        Public Overrides Property ParentIsChildNode As Boolean
            Get
                ' A model node is a root, so this always reports False, and the empty setter
                ' discards any value written by bindings or by the serializer.
                Return False
            End Get
            Set(value As Boolean)

            End Set
        End Property

        <IgnoreDataMember()> _
        <Browsable(False)> _
        Public Property AccessModel As AccessModel

        <DataMember(EmitDefaultValue:=False)> _
        <Browsable(False)> _
        Public Overrides Property ExcludeFromNavigationTree As Boolean
            Get
                ' Always False; with EmitDefaultValue:=False it is therefore never written, and
                ' incoming values are dropped by the empty setter.
                Return False
            End Get
            Set(value As Boolean)

            End Set
        End Property

#End Region

        Public Function AddSearchParameter() As SearchParameterField
            ' Same as the titled overload but with no title, so the field's Header falls back to
            ' its own rules.
            Return AddSearchParameter(Nothing)
        End Function
        Public Function AddSearchParameter(title As String) As SearchParameterField
            ' The field is created with this node as owner before it is added. Adding goes through
            ' SearchParameters so the collection exists, and it raises a change of
            ' SearchParameters.
            Dim parameterField As SearchParameterField = New SearchParameterField(Me)
            parameterField.Title = title
            SearchParameters.Add(parameterField)
            Return parameterField
        End Function

#Region "AccessModelNode no permission available"

        <IgnoreDataMember()> _
        <Browsable(False)> _
        Public Overrides ReadOnly Property AccessPermission As RootPermission
            Get
                ' A model node carries no root permission of its own; its rights come from Permits
                ' through ProcessPermission.
                Return Nothing
            End Get
        End Property

        <IgnoreDataMember()> _
        <Browsable(False)> _
        Public Overrides Property InheritAddFromWritePermission As Boolean
            Get
                ' Add rights are never inherited from write rights on this node, and the setter
                ' ignores assignments.
                Return False
            End Get
            Set(ByVal value As Boolean)

            End Set
        End Property

#End Region

#Region "Defined Permissions within AccessModelNode with AccessModel fallback"

        Public Overrides Function ProcessPermission(ByVal process As ProcessType) As Boolean
            ' HasPermission returns a nullable Boolean, and an explicit False wins just like True.
            ' For example, a node with Delete set to False denies delete even when AccessModel
            ' allows it. Only Nothing hands the decision to AccessModel.
            Dim permission = Permits.HasPermission(process)
            If permission.HasValue Then
                Return permission.Value
            Else
                Return AccessModel.ProcessPermission(process)
            End If
        End Function

        Public Overrides Function ProcessPermission(ByVal employRow As EmployModel.EmployRow, ByVal process As ProcessType) As Boolean
            ' The row only affects the node's own Permits check; the AccessModel fallback uses the
            ' process alone.
            Dim permission = Permits.HasPermission(employRow, process)
            If permission.HasValue Then
                Return permission.Value
            Else
                Return AccessModel.ProcessPermission(process)
            End If
        End Function

        Public Overrides Function ProcessPermission(ByVal isNewRow As Boolean?, ByVal currectM4User As Boolean?, ByVal process As ProcessType) As Boolean
            ' The new-row and current-user flags, including Nothing values, are passed to Permits
            ' only; the fallback ignores them.
            Dim permission = Permits.HasPermission(isNewRow, currectM4User, process)
            If permission.HasValue Then
                Return permission.Value
            Else
                Return AccessModel.ProcessPermission(process)
            End If
        End Function

#End Region

#Region "Search Permission trees"

        Public Function SearchPermission() As Boolean
            ' Goes through the same node-then-model chain as every other process.
            Return ProcessPermission(ProcessType.Search)
        End Function

        <IgnoreDataMember()> _
        Public Overrides ReadOnly Property ReadPermissionTree As String
            Get
                ' Defined shows only the node, and Undefined shows only the AccessModel.
                ' DefinedWithConditions lists the node first and then the model, since the node
                ' rule may fail its runtime conditions, for example "NodeHeader (A), ModelHeader
                ' (B)". Any other IsDefinedType value throws.
                Dim isDefined As IsDefinedType = Permits.IsDefinedType(ProcessType.Read)
                Select Case isDefined
                    Case isDefined.Defined
                        Return Header + " (" + Permits.DefinedPermissionType(ProcessType.Read).ToString() + ")"
                    Case isDefined.Undefined
                        Return Me.AccessModel.Header + " (" + Me.AccessModel.ReadPermission.PermissionType.ToString() + ")"
                    Case isDefined.DefinedWithConditions
                        Return Header + " (" + Permits.DefinedPermissionType(ProcessType.Read).ToString() + "), " + Me.AccessModel.Header + " (" + Me.AccessModel.ReadPermission.PermissionType.ToString() + ")"
                    Case Else
                        Throw New Exception("Unexpected IsDefinedType: " + isDefined.ToString())
                End Select
            End Get
        End Property

        <IgnoreDataMember()> _
        Public Overrides ReadOnly Property WritePermissionTree As String
            Get
                ' Same chain as ReadPermissionTree, using the model's WritePermission when the
                ' node is undefined or conditional.
                Dim isDefined As IsDefinedType = Permits.IsDefinedType(ProcessType.Write)
                Select Case isDefined
                    Case isDefined.Defined
                        Return Header + " (" + Permits.DefinedPermissionType(ProcessType.Write).ToString() + ")"
                    Case isDefined.Undefined
                        Return Me.AccessModel.Header + " (" + Me.AccessModel.WritePermission.PermissionType.ToString() + ")"
                    Case isDefined.DefinedWithConditions
                        Return Header + " (" + Permits.DefinedPermissionType(ProcessType.Write).ToString() + "), " + Me.AccessModel.Header + " (" + Me.AccessModel.WritePermission.PermissionType.ToString() + ")"
                    Case Else
                        Throw New Exception("Unexpected IsDefinedType: " + isDefined.ToString())
                End Select
            End Get
        End Property

        <IgnoreDataMember()> _
        Public Overrides ReadOnly Property AddPermissionTree As String
            Get
                ' Same chain, with AccessModel.AddPermission as the fallback text.
                Dim isDefined As IsDefinedType = Permits.IsDefinedType(ProcessType.Add)
                Select Case isDefined
                    Case isDefined.Defined
                        Return Header + " (" + Permits.DefinedPermissionType(ProcessType.Add).ToString() + ")"
                    Case isDefined.Undefined
                        Return Me.AccessModel.Header + " (" + Me.AccessModel.AddPermission.PermissionType.ToString() + ")"
                    Case isDefined.DefinedWithConditions
                        Return Header + " (" + Permits.DefinedPermissionType(ProcessType.Add).ToString() + "), " + Me.AccessModel.Header + " (" + Me.AccessModel.AddPermission.PermissionType.ToString() + ")"
                    Case Else
                        Throw New Exception("Unexpected IsDefinedType: " + isDefined.ToString())
                End Select
            End Get
        End Property

        <IgnoreDataMember()> _
        Public Overrides ReadOnly Property DeletePermissionTree As String
            Get
                ' Same chain, with AccessModel.DeletePermission as the fallback text.
                Dim isDefined As IsDefinedType = Permits.IsDefinedType(ProcessType.Delete)
                Select Case isDefined
                    Case isDefined.Defined
                        Return Header + " (" + Permits.DefinedPermissionType(ProcessType.Delete).ToString() + ")"
                    Case isDefined.Undefined
                        Return Me.AccessModel.Header + " (" + Me.AccessModel.DeletePermission.PermissionType.ToString() + ")"
                    Case isDefined.DefinedWithConditions
                        Return Header + " (" + Permits.DefinedPermissionType(ProcessType.Delete).ToString() + "), " + Me.AccessModel.Header + " (" + Me.AccessModel.DeletePermission.PermissionType.ToString() + ")"
                    Case Else
                        Throw New Exception("Unexpected IsDefinedType: " + isDefined.ToString())
                End Select
            End Get
        End Property

        <IgnoreDataMember()> _
        Public Overrides ReadOnly Property ExportPermissionTree As String
            Get
                ' Same chain, with AccessModel.ExportPermission as the fallback text.
                Dim isDefined As IsDefinedType = Permits.IsDefinedType(ProcessType.Export)
                Select Case isDefined
                    Case isDefined.Defined
                        Return Header + " (" + Permits.DefinedPermissionType(ProcessType.Export).ToString() + ")"
                    Case isDefined.Undefined
                        Return Me.AccessModel.Header + " (" + Me.AccessModel.ExportPermission.PermissionType.ToString() + ")"
                    Case isDefined.DefinedWithConditions
                        Return Header + " (" + Permits.DefinedPermissionType(ProcessType.Export).ToString() + "), " + Me.AccessModel.Header + " (" + Me.AccessModel.ExportPermission.PermissionType.ToString() + ")"
                    Case Else
                        Throw New Exception("Unexpected IsDefinedType: " + isDefined.ToString())
                End Select
            End Get
        End Property

        <IgnoreDataMember()> _
        Public Overrides ReadOnly Property HistoryPermissionTree As String
            Get
                ' Same chain, with AccessModel.HistoryPermission as the fallback text.
                Dim isDefined As IsDefinedType = Permits.IsDefinedType(ProcessType.History)
                Select Case isDefined
                    Case isDefined.Defined
                        Return Header + " (" + Permits.DefinedPermissionType(ProcessType.History).ToString() + ")"
                    Case isDefined.Undefined
                        Return Me.AccessModel.Header + " (" + Me.AccessModel.HistoryPermission.PermissionType.ToString() + ")"
                    Case isDefined.DefinedWithConditions
                        Return Header + " (" + Permits.DefinedPermissionType(ProcessType.History).ToString() + "), " + Me.AccessModel.Header + " (" + Me.AccessModel.HistoryPermission.PermissionType.ToString() + ")"
                    Case Else
                        Throw New Exception("Unexpected IsDefinedType: " + isDefined.ToString())
                End Select
            End Get
        End Property

        <IgnoreDataMember()> _
        <Browsable(True)> _
        <Category("AccessModelNode")> _
        <Description("Shows all access tree items with search permission that might be applied on runtime. If multiple items are displayed, only the last one is without conditions, while the preceding ones might not meet runtime conditions.")> _
        Public ReadOnly Property SearchPermissionTree As String
            Get
                ' Unlike the other trees this one is not an override, and it is shown in the
                ' property grid. Search rights are resolved the same way as the rest.
                Dim isDefined As IsDefinedType = Permits.IsDefinedType(ProcessType.Search)
                Select Case isDefined
                    Case isDefined.Defined
                        Return Me.Header + " (" + Permits.DefinedPermissionType(ProcessType.Search).ToString() + ")"
                    Case isDefined.Undefined
                        Return Me.AccessModel.Header + " (" + Me.AccessModel.SearchPermission.PermissionType.ToString() + ")"
                    Case isDefined.DefinedWithConditions
                        Return Me.Header + " (" + Permits.DefinedPermissionType(ProcessType.Search).ToString() + "), " + Me.AccessModel.Header + " (" + Me.AccessModel.SearchPermission.PermissionType.ToString() + ")"
                    Case Else
                        Throw New Exception("Unexpected IsDefinedType: " + isDefined.ToString())
                End Select
            End Get
        End Property

#End Region

#Region "Export Adapter"

        ''' <summary>
        ''' WithEvents so that OnExportAdapterPropertyChanged follows whichever definition is
        ''' currently assigned.
        ''' </summary>
        Private WithEvents _ExportAdapter As ClassDefinition

        <DataMember(EmitDefaultValue:=False)> _
        <Browsable(False)> _
        Private Property ExportAdapterData As ClassDefinition
            Get
                ' Returns Nothing when the definition is missing or empty, so no empty adapter is
                ' written to the stored data.
                If _ExportAdapter Is Nothing OrElse _ExportAdapter.IsEmpty Then
                    Return Nothing
                Else
                    Return _ExportAdapter
                End If
            End Get
            Set(value As ClassDefinition)
                _ExportAdapter = value
                If value IsNot Nothing Then
                    ' The required interface is set again on any incoming definition, so a
                    ' definition read from stored data carries the same type constraint as one
                    ' created lazily.
                    _ExportAdapter.RequiredTypeData = GetType(GALNOTIA.ExportAdapter.IExportAdapter)
                End If
                RaisePropertyChanged("ExportAdapter")
            End Set
        End Property

        ''' <summary>
        ''' Default ExportAdapter for AccessModel. Exports data table or datasets. Must implement M4.ExportAdapter.IExportAdapter.
        ''' </summary>
        <IgnoreDataMember()> _
        <Browsable(True)> _
        <Category("AccessModel")> _
        <Description("Default ExportAdapter for AccessModel. Exports data table or datasets. Must implement M4.ExportAdapter.IExportAdapter.")> _
        <PropertyGrid.Attributes.ExpandableObject()> _
        Public ReadOnly Property ExportAdapter As ClassDefinition
            Get
                If _ExportAdapter Is Nothing Then
                    ' Created lazily with its required interface, so the grid always has a
                    ' definition to expand.
                    _ExportAdapter = New ClassDefinition("ExportAdapter", False, Me)
                    _ExportAdapter.RequiredTypeData = GetType(GALNOTIA.ExportAdapter.IExportAdapter)
                End If
                Return _ExportAdapter
            End Get
        End Property
        Private Sub OnExportAdapterPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _ExportAdapter.PropertyChanged
            ' Nested changes are forwarded with the nested sender and a prefixed name.
            ' SelectedExportAdapter is raised as well because its text depends on this definition.
            RaisePropertyChanged(sender, "ExportAdapter." + e.PropertyName)
            RaisePropertyChanged("SelectedExportAdapter")
        End Sub

        <IgnoreDataMember()> _
          <Browsable(False)> _
          Public ReadOnly Property ExportAdapterObject As GALNOTIA.ExportAdapter.IExportAdapter
            Get
                ' Resolution order: the node's own definition if it is defined, then the
                ' AccessModel's, otherwise Nothing. DirectCast throws if the created object does
                ' not implement IExportAdapter.
                If Not Me.ExportAdapter.IsDefined Then
                    If Not Me.AccessModel.ExportAdapter.IsDefined Then
                        Return Nothing
                    End If
                    Return DirectCast(Me.AccessModel.ExportAdapter.GetObject(), GALNOTIA.ExportAdapter.IExportAdapter)
                Else
                    Return DirectCast(Me.ExportAdapter.GetObject(), GALNOTIA.ExportAdapter.IExportAdapter)
                End If
            End Get
        End Property

        <IgnoreDataMember()> _
         <Browsable(True)> _
         <Category("AccessModelNode")> _
         <Description("Selected ExportAdapter.")> _
         Public ReadOnly Property SelectedExportAdapter As String
            Get
                ' Chooses by IsEmpty, while ExportAdapterObject chooses by IsDefined.
                If Me.ExportAdapter.IsEmpty Then
                    Return Me.AccessModel.ExportAdapter.Header
                Else
                    Return Me.ExportAdapter.Header
                End If
            End Get
        End Property

#End Region

#Region "SearchReader"

        <IgnoreDataMember()> _
       <Browsable(True)> _
       <Category("AccessModelNode")> _
       <Description("Reads data tables based on a Search object. Must implement M4.DataAdapter.ISearchReader.")> _
       <PropertyGrid.Attributes.ExpandableObject()> _
        Public ReadOnly Property SearchReader As ClassDefinition
            Get
                ' Lazy creation, mirroring ExportAdapter, with ISearchReader as the required
                ' interface.
                If _SearchReader Is Nothing Then
                    _SearchReader = New ClassDefinition("SearchReader", False, Me)
                    _SearchReader.RequiredTypeData = GetType(GALNOTIA.DataAdapter.ISearchReader)
                End If
                Return _SearchReader
            End Get
        End Property
        Private Sub OnSearchReaderPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _SearchReader.PropertyChanged
            ' Forwards nested changes and refreshes SelectedSearchReader, which shows this
            ' definition's header.
            RaisePropertyChanged(sender, "SearchReader." + e.PropertyName)
            RaisePropertyChanged("SelectedSearchReader")
        End Sub
        ''' <summary>
        ''' Declared after its first use, which is fine in VB; WithEvents ties it to
        ''' OnSearchReaderPropertyChanged.
        ''' </summary>
        Private WithEvents _SearchReader As ClassDefinition

        <DataMember()> _
        <Browsable(False)> _
        Private Property SearchReaderData As ClassDefinition
            Get
                ' Reading goes through SearchReader, so serializing creates the definition if it
                ' is missing. Without EmitDefaultValue:=False, an empty reader is still written as
                ' a null member.
                If Me.SearchReader.IsEmpty Then
                    Return Nothing
                Else
                    Return Me.SearchReader
                End If
            End Get
            Set(value As ClassDefinition)
                _SearchReader = value
                If value IsNot Nothing Then
                    ' As with the export adapter, an incoming definition gets the required
                    ' interface set again.
                    _SearchReader.RequiredTypeData = GetType(GALNOTIA.DataAdapter.ISearchReader)
                End If
                RaisePropertyChanged("SearchReader")
            End Set
        End Property

        <IgnoreDataMember()> _
      <Browsable(False)> _
      Public ReadOnly Property SearchReaderObject As GALNOTIA.DataAdapter.ISearchReader
            Get
                ' Resolution order: the node's reader if it is defined, then the AccessModel's,
                ' otherwise Nothing. A cast failure throws.
                If Me.SearchReader.IsDefined = False Then
                    If Me.AccessModel.SearchReader.IsDefined = False Then
                        Return Nothing
                    End If
                    Return DirectCast(Me.AccessModel.SearchReader.GetObject(), GALNOTIA.DataAdapter.ISearchReader)
                Else
                    Return DirectCast(Me.SearchReader.GetObject(), GALNOTIA.DataAdapter.ISearchReader)
                End If
            End Get
        End Property

        <IgnoreDataMember()> _
        <Browsable(True)> _
        <Category("AccessModelNode")> _
        <Description("SearchReader or AccessModel.SearchReader if SearchReader.IsEmpty.")> _
         Public ReadOnly Property SelectedSearchReader As String
            Get
                ' Picks the header by IsEmpty; SearchReaderObject picks by IsDefined.
                If Me.SearchReader.IsEmpty Then
                    Return Me.AccessModel.SearchReader.Header
                Else
                    Return Me.SearchReader.Header
                End If
            End Get
        End Property
#End Region

    End Class

    <CollectionDataContract()> _
    Public Class AccessModelNodes
        Inherits ObservableCollection(Of AccessModelNode)

        ''' <summary>
        ''' Linear scan that returns the first node whose AccessKey equals the key, or Nothing when
        ''' none match; duplicate keys after the first are never returned.
        ''' </summary>
        Public Function GetNode(ByVal key As String) As AccessModelNode

            For Each node As AccessModelNode In Me

                If node.AccessKey = key Then
                    Return node
                End If

            Next

            Return Nothing

        End Function

    End Class

End Namespace
