' Mirrors a DataNode tree as a tree of access nodes that carry their own titles, keys, fields,
' child nodes, validations and permits, and resolves permissions and settings by walking up
' through ParentNode. The constructor calls SetDataNode, which creates one AccessField per data
' field and one child AccessNode per data child node, so building one node builds the whole
' mirrored subtree. Parent links are kept by the collection-changed handlers, which set ParentNode
' on items added to Fields or ChildNodes and clear it on removed items. Permission queries consult
' this node's Permits first and fall back to the parent chain when they yield no value, and
' several results are cached on first read.
Option Strict On
Option Explicit On

Imports GALNOTIA.Tools

Namespace ApplicationModel
    ''' <summary>
    ''' AccessNode gets a DataNode
    ''' and inherits all functionality from AppModelItem
    ''' </summary>
    <Runtime.Serialization.DataContractAttribute()>
    Public Class AccessNode
        Inherits AppModelItem

        ''' <summary>
        ''' Passes parentItem to the base before checking dataNode, so a null dataNode throws
        ''' ArgumentNullException only after base construction has run. SetDataNode runs last and
        ''' constructs child AccessNode instances recursively, so the cost grows with the size of
        ''' the DataNode subtree.
        ''' </summary>
        Public Sub New(parentItem As AppModelItem, dataNode As DataNode)
            MyBase.New(parentItem)
            If dataNode Is Nothing Then Throw New System.ArgumentNullException("dataNode")
            Me.IsMandatory = True
            SetDataNode(dataNode)
        End Sub

        ''' <summary>
        ''' Falls back to the DataNode header when Title is empty; VB string equality treats Nothing
        ''' as equal to "", so an unset Title falls back too. Not serialized, so it is recomputed
        ''' from Title and DataNode on every read.
        ''' </summary>
        <System.ComponentModel.Browsable(False)>
        <Runtime.Serialization.IgnoreDataMember()>
        Public Overrides ReadOnly Property Header As String
            Get
                If Me.Title = "" Then
                    Return Me.DataNode.Header
                Else
                    Return Me.Title
                End If
            End Get
        End Property

#Region "SingularTitle, SingularHeader"

        Private _SingularTitle As String

        ''' <summary>
        ''' The setter only acts when the value differs under VB string comparison, so changing
        ''' Nothing to "" (or back) raises nothing and skips validation. Both SingularTitle and
        ''' SingularHeader are announced because SingularHeader is derived from this value.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=False)> _
        <System.ComponentModel.Browsable(True)> _
        <System.ComponentModel.CategoryAttribute("AccessNode")> _
        <System.ComponentModel.DescriptionAttribute("Title for one item.")> _
        <Xceed.Wpf.Toolkit.PropertyGrid.Attributes.PropertyOrderAttribute(0)> _
        Public Property SingularTitle As String
            Get
                Return _SingularTitle
            End Get
            Set(value As String)
                If _SingularTitle <> value Then
                    StringProperties.Validate(value, 0, 0, False, False)
                    _SingularTitle = value
                    RaisePropertyChanged("SingularTitle")
                    RaisePropertyChanged("SingularHeader")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Same fallback rule as Header: a non-empty SingularTitle wins, otherwise
        ''' DataNode.SingularHeader is used, and Nothing counts as empty.
        ''' </summary>
        <System.ComponentModel.Browsable(False)>
        <Runtime.Serialization.IgnoreDataMember()>
        Public ReadOnly Property SingularHeader As String
            Get
                If Me.SingularTitle <> "" Then Return Me.SingularTitle
                Return Me.DataNode.SingularHeader
            End Get
        End Property

        Private _HeaderTemplate As String

        ''' <summary>
        ''' Unlike SingularTitle, the setter neither compares nor validates, so PropertyChanged
        ''' fires on every assignment, even of the same value.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=False)> _
        <System.ComponentModel.Browsable(True)> _
        <System.ComponentModel.CategoryAttribute("AccessNode")> _
        <System.ComponentModel.DescriptionAttribute("Template for record header. Access fields marked as IsHeaderField can be used in template with syntax [FieldKey].")> _
        Public Property HeaderTemplate As String
            Get
                Return _HeaderTemplate
            End Get
            Set(value As String)
                _HeaderTemplate = value
                RaisePropertyChanged("HeaderTemplate")
            End Set
        End Property

#End Region

#Region "DataNode"

#Region "GALNOTIA.ApplicationModel.AccessNode.DataNode"

        ''' <summary>
        ''' Declared WithEvents so each assignment detaches the handler from the previous DataNode
        ''' and attaches OnDataNodePropertyChanged to the new one.
        ''' </summary>
        Private WithEvents _DataNode As DataNode

        ''' <summary>
        ''' The setter does not rebuild Fields or ChildNodes; only SetDataNode creates them from a
        ''' DataNode, so assigning a different DataNode later leaves the existing access fields and
        ''' child nodes as they were.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute()> _
        <System.ComponentModel.Browsable(True)> _
        <System.ComponentModel.CategoryAttribute("AccessNode")> _
        <System.ComponentModel.DescriptionAttribute("DataNode that is given access to.")> _
        <Xceed.Wpf.Toolkit.PropertyGrid.Attributes.ExpandableObjectAttribute()> _
        Public Property DataNode As DataNode
            Get
                Return _DataNode
            End Get
            Set(value As DataNode)
                _DataNode = value
                RaisePropertyChanged("DataNode")
            End Set
        End Property

        ''' <summary>
        ''' Forwards every DataNode change with a "DataNode." prefix and the original sender, e.g. a
        ''' change of Header on the data node is raised here as "DataNode.Header". A change of Key
        ''' is also raised as AccessKey, because AccessKey falls back to DataNode.Key when CustomKey
        ''' is empty.
        ''' </summary>
        Private Sub OnDataNodePropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _DataNode.PropertyChanged
            RaisePropertyChanged(sender, "DataNode." & e.PropertyName)
            If e.PropertyName = "Key" Then
                RaisePropertyChanged("AccessKey")
            End If
        End Sub

#End Region

#Region "GALNOTIA.ApplicationModel.AccessNode.ParentNode"

        ''' <summary>
        ''' Not serialized; after deserialization the owning node's ChildNodesData setter assigns
        ''' ParentNode to each child it keeps.
        ''' </summary>
        Private _ParentNode As AccessNode

        ''' <summary>
        ''' The new parent is stored before OnParentNodeChanged runs, so an override sees the
        ''' updated ParentNode. The hook runs even when the same parent is assigned again, and no
        ''' PropertyChanged is raised.
        ''' </summary>
        <Runtime.Serialization.IgnoreDataMember()> _
        <System.ComponentModel.Browsable(False)> _
        Public Property ParentNode As AccessNode
            Get
                Return _ParentNode
            End Get
            Set(value As AccessNode)
                Dim oldParent As AccessNode = _ParentNode
                _ParentNode = value
                OnParentNodeChanged(oldParent, _ParentNode)
            End Set
        End Property

        ''' <summary>
        ''' Climbs ParentNode links to the topmost node and casts it; if that node is not an
        ''' AccessModelNode, DirectCast throws InvalidCastException, so each chain is expected to
        ''' end at an AccessModelNode.
        ''' </summary>
        <Runtime.Serialization.IgnoreDataMember()> _
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property AccessModelNode As AccessModelNode
            Get
                If Me.ParentNode Is Nothing Then
                    Return DirectCast(Me, AccessModelNode)
                Else
                    Return Me.ParentNode.AccessModelNode
                End If
            End Get
        End Property

        ''' <summary>
        ''' A type test, so it is also True for any type derived from AccessModelNode.
        ''' </summary>
        <Runtime.Serialization.IgnoreDataMember()> _
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property IsAccessModelNode As Boolean
            Get
                If TypeOf Me Is AccessModelNode Then Return True
                Return False
            End Get
        End Property


        ''' <summary>
        ''' Returns this node typed as AccessRootNode, or Nothing for any other type; unlike
        ''' AccessModelNode it does not search ancestors. AddChildNodes uses it only after
        ''' IsAccessRootNodeType has returned True.
        ''' </summary>
        <Runtime.Serialization.IgnoreDataMember()> _
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property AccessRootNode As AccessRootNode
            Get
                If TypeOf Me Is AccessRootNode Then Return DirectCast(Me, AccessRootNode)
                Return Nothing
            End Get
        End Property

        <Runtime.Serialization.IgnoreDataMember()> _
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property IsAccessRootNodeType As Boolean
            Get
                If TypeOf Me Is AccessRootNode Then Return True
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Empty here; a derived type can override it and receives the previous parent (Nothing on
        ''' first attachment) and the new one (Nothing when removed from a parent's collection).
        ''' </summary>
        Protected Overridable Sub OnParentNodeChanged(oldNode As AccessNode, newNode As AccessNode)

        End Sub

#End Region 'GALNOTIA.ApplicationModel.AccessNode.ParentNode

#End Region

#Region "GALNOTIA.ApplicationModel.AccessNode.CustomKey"

        Private _CustomKey As String

        ''' <summary>
        ''' The setter also raises AccessKey because that value is derived from CustomKey; no check
        ''' of uniqueness among siblings is made here.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=False)> _
        <System.ComponentModel.Browsable(True)> _
        <System.ComponentModel.CategoryAttribute("AccessNode")> _
        <System.ComponentModel.DescriptionAttribute("CustomKey for this AccessNode. Must be unique for all children of parent node. Is used as Key for this node if defined. Leave blank to use DataNode.Key.")> _
        Public Property CustomKey As String
            Get
                Return _CustomKey
            End Get
            Set(value As String)
                _CustomKey = value
                RaisePropertyChanged("CustomKey")
                ' change of CustomKey also changes AccessKey
                RaisePropertyChanged("AccessKey")
            End Set
        End Property

        ''' <summary>
        ''' An empty or Nothing CustomKey yields DataNode.Key: CustomKey "" with DataNode.Key "K"
        ''' gives "K", while CustomKey "C" gives "C".
        ''' </summary>
        <Runtime.Serialization.IgnoreDataMember()> _
        <System.ComponentModel.Browsable(True)> _
        <System.ComponentModel.CategoryAttribute("AccessNode")> _
        <System.ComponentModel.ReadOnly(True)> _
        <System.ComponentModel.DescriptionAttribute("AccessKey is used to identify an AccessNode.")> _
        Public ReadOnly Property AccessKey As String
            Get
                If Me.CustomKey = "" Then
                    Return Me.DataNode.Key
                Else
                    Return Me.CustomKey
                End If
            End Get
        End Property

#End Region 'GALNOTIA.ApplicationModel.AccessNode.CustomKey

#Region "Fields"

        ''' <summary>
        ''' WithEvents, so replacing the collection in the Fields setter moves the CollectionChanged
        ''' subscription to the new collection.
        ''' </summary>
        Private WithEvents _Fields As AccessFields

        ''' <summary>
        ''' Serialized directly, so deserialization goes through this setter. In a WebClient app
        ''' only fields whose AccessPermission.HasPermission is True are copied into a new
        ''' collection and the rest are left out of this node; other app types keep the given
        ''' instance. Each kept field then gets this node as ParentNode, because items already
        ''' inside a newly assigned collection raise no CollectionChanged.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute()> _
        <System.ComponentModel.Browsable(False)> _
        Public Property Fields As AccessFields
            Get
                If _Fields Is Nothing Then _Fields = New AccessFields
                Return _Fields
            End Get
            Set(value As AccessFields)
                If value Is Nothing Then Throw New System.ArgumentNullException("value")
                If M4App.AppSettings.M4AppType = M4AppType.WebClient Then
                    Dim list As New AccessFields
                    For Each field As AccessField In value
                        If field.AccessPermission.HasPermission = True Then
                            list.Add(field)
                        End If
                    Next
                    _Fields = list
                Else
                    _Fields = value
                End If
                ' Reads through the Fields getter, which now returns the collection just assigned,
                ' filtered or not.
                For Each item As AccessField In Fields
                    item.ParentNode = Me
                Next
                RaisePropertyChanged("Fields")
            End Set
        End Property

        ''' <summary>
        ''' Move only reorders items within the same collection, so parent links are left alone; for
        ''' other actions removed items lose their parent and added items get this node. Fields is
        ''' announced for every action, Move included.
        ''' </summary>
        Private Sub OnFieldsCollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _Fields.CollectionChanged
            If e.Action <> System.Collections.Specialized.NotifyCollectionChangedAction.Move Then
                If e.OldItems IsNot Nothing Then
                    For Each item As AccessField In e.OldItems
                        item.ParentNode = Nothing
                    Next
                End If
                If e.NewItems IsNot Nothing Then
                    For Each item As AccessField In e.NewItems
                        item.ParentNode = Me
                    Next
                End If
            End If
            RaisePropertyChanged("Fields")
        End Sub

#End Region 'GALNOTIA.ApplicationModel.AccessNode.Fields

#Region "GALNOTIA.ApplicationModel.AccessNode.ChildNodes"

        ''' <summary>
        ''' Serialization surrogate for the child collection: an empty or absent collection is
        ''' returned as Nothing, so with EmitDefaultValue False it is omitted. The setter is the
        ''' deserialization path; it applies the same WebClient permission filter as Fields, assigns
        ''' ParentNode on each kept child and raises no PropertyChanged.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=False)> _
        <System.ComponentModel.Browsable(False)> _
        Private Property ChildNodesData As AccessNodes
            Get
                If _ChildNodes Is Nothing OrElse _ChildNodes.Count = 0 Then Return Nothing
                Return _ChildNodes
            End Get
            Set(value As AccessNodes)
                If value Is Nothing Then Throw New System.ArgumentNullException("value")
                If M4App.AppSettings.M4AppType = M4AppType.WebClient Then
                    Dim list As New AccessNodes
                    For Each node As AccessNode In value
                        If node.AccessPermission.HasPermission = True Then
                            list.Add(node)
                        End If
                    Next
                    _ChildNodes = list
                Else
                    _ChildNodes = value
                End If
                For Each item As AccessNode In _ChildNodes
                    item.ParentNode = Me
                Next
            End Set
        End Property

        ''' <summary>
        ''' Shared by ChildNodesData and ChildNodes; being WithEvents, each replacement moves the
        ''' CollectionChanged subscription to the new collection.
        ''' </summary>
        Private WithEvents _ChildNodes As AccessNodes

        ''' <summary>
        ''' Creates an empty collection on first read, so callers never get Nothing; contents change
        ''' through the collection itself, whose events keep the parent links.
        ''' </summary>
        <Runtime.Serialization.IgnoreDataMember()> _
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property ChildNodes As AccessNodes
            Get
                If _ChildNodes Is Nothing Then
                    _ChildNodes = New AccessNodes
                End If
                Return _ChildNodes
            End Get
        End Property

        ''' <summary>
        ''' Same parent-link rule as OnFieldsCollectionChanged, applied to child nodes; ChildNodes
        ''' is announced for every action.
        ''' </summary>
        Private Sub OnChildNodesCollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _ChildNodes.CollectionChanged
            If e.Action <> System.Collections.Specialized.NotifyCollectionChangedAction.Move Then
                If e.OldItems IsNot Nothing Then
                    For Each item As AccessNode In e.OldItems
                        item.ParentNode = Nothing
                    Next
                End If
                If e.NewItems IsNot Nothing Then
                    For Each item As AccessNode In e.NewItems
                        item.ParentNode = Me
                    Next
                End If
            End If
            RaisePropertyChanged("ChildNodes")
        End Sub

        ''' <summary>
        ''' Returns a new list of all descendants, excluding this node. Each node's direct children
        ''' (and, for a root-node type, its ChildRootNodes) are listed together before any of their
        ''' descendants. Example: with children B and C, where B has D and C has E, the order is B,
        ''' C, D, E; if D also has F it becomes B, C, D, F, E.
        ''' </summary>
        Public Function GetAllChildNodes() As List(Of AccessNode)
            Dim l As New List(Of AccessNode)
            AddChildNodes(Me, l)
            Return l
        End Function
        ''' <summary>
        ''' The order of the four loops sets the listing: both kinds of direct children are appended
        ''' first, then recursion descends into ordinary children and after them into child root
        ''' nodes. The DirectCast only types the root node as AccessNode for the list.
        ''' </summary>
        Private Sub AddChildNodes(accessNode As AccessNode, childNodes As List(Of AccessNode))
            For Each node As AccessNode In accessNode.ChildNodes
                childNodes.Add(node)
            Next
            If accessNode.IsAccessRootNodeType = True Then
                For Each node As AccessRootNode In accessNode.AccessRootNode.ChildRootNodes
                    childNodes.Add(DirectCast(node, AccessNode))
                Next
            End If
            For Each node As AccessNode In accessNode.ChildNodes
                AddChildNodes(node, childNodes)
            Next
            If accessNode.IsAccessRootNodeType = True Then
                For Each node As AccessRootNode In accessNode.AccessRootNode.ChildRootNodes
                    AddChildNodes(node, childNodes)
                Next
            End If
        End Sub

#End Region

#Region "Validations"

        ''' <summary>
        ''' WithEvents so the PropertyChanged handler follows whichever Validations instance is
        ''' current.
        ''' </summary>
        Private WithEvents _Validations As Validations

        ''' <summary>
        ''' Returns Nothing for an empty collection so it is omitted from serialization, and Nothing
        ''' too if Validations was never created. The setter is the deserialization path and raises
        ''' Validations.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=False)> _
        <System.ComponentModel.Browsable(False)> _
        Private Property ValidationsData As Validations
            Get
                If _Validations IsNot Nothing AndAlso _Validations.Items.Count = 0 Then Return Nothing
                Return _Validations
            End Get
            Set(value As Validations)
                _Validations = value
                RaisePropertyChanged("Validations")
            End Set
        End Property

        ''' <summary>
        ''' Created on first read with the name "NodeValidation" and this node as owner, so reading
        ''' it never returns Nothing but may create an empty instance.
        ''' </summary>
        <Runtime.Serialization.IgnoreDataMember()> _
        <System.ComponentModel.Browsable(True)> _
        <System.ComponentModel.CategoryAttribute("AccessNode")> _
        <System.ComponentModel.DescriptionAttribute("ClassDefinition for custom validation. Class must implement INodeValidation.")> _
        Public ReadOnly Property Validations As Validations
            Get
                If _Validations Is Nothing Then _Validations = _
                    New Validations("NodeValidation", Me)
                Return _Validations
            End Get
        End Property

        ''' <summary>
        ''' Builds a new list on every read from the class definitions that are defined, casting
        ''' each object from GetObject to INodeValidation; an object that does not implement it
        ''' makes DirectCast throw InvalidCastException. Undefined entries are skipped, so the list
        ''' can be empty.
        ''' </summary>
        <Runtime.Serialization.IgnoreDataMember()> _
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property SelectedValidations As List(Of INodeValidation)
            Get
                Dim l As New List(Of INodeValidation)
                For Each validation As ClassDefinition In Me.Validations.ValidationCollection
                    If validation.IsDefined = True Then
                        l.Add(DirectCast(validation.GetObject, INodeValidation))
                    End If
                Next
                Return l
            End Get
        End Property

        ''' <summary>
        ''' Listens to PropertyChanged of the Validations object, not to a collection event, and
        ''' re-raises it as Validations with the original sender.
        ''' </summary>
        Private Sub OnValidationsCollectionChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles _Validations.PropertyChanged
            RaisePropertyChanged(sender, "Validations")
        End Sub

#End Region

#Region "Permits"

        ''' <summary>
        ''' Collects titles in collection order, keeping duplicates and Nothing titles; AddNewPermit
        ''' uses the list when deriving a new title.
        ''' </summary>
        Public Function GetPermitTitles() As List(Of String)
            Dim l As New List(Of String)
            For Each permit As Permit In Me.Permits
                l.Add(permit.Title)
            Next
            Return l
        End Function

        ''' <summary>
        ''' Passes the prefix "Permit " and the current titles to StringFunctions.GetIndexedName,
        ''' then delegates to the overload that takes a title.
        ''' </summary>
        Public Function AddNewPermit() As Permit
            Dim title As String = StringFunctions.GetIndexedName("Permit ", GetPermitTitles)
            Return AddNewPermit(title)
        End Function

        ''' <summary>
        ''' Creates the permit with this node as owner and adds it to Permits, which raises Permits
        ''' through OnPermitsCollectionChanged; the title is not checked against existing ones.
        ''' </summary>
        Public Function AddNewPermit(ByVal title As String) As Permit
            Dim item As New Permit(Me)
            item.Title = title
            Permits.Add(item)
            Return item
        End Function

        ''' <summary>
        ''' Serialization surrogate: an empty or absent collection becomes Nothing and is omitted.
        ''' The setter replaces the collection without filtering or raising PropertyChanged, and
        ''' because _Permits is WithEvents the handler moves to the new instance.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=False)> _
        <System.ComponentModel.Browsable(False)> _
        Private Property PermitsData As Permits
            Get
                If _Permits Is Nothing OrElse _Permits.Count = 0 Then Return Nothing
                Return _Permits
            End Get
            Set(value As Permits)
                _Permits = value
            End Set
        End Property

        Private WithEvents _Permits As Permits

        ''' <summary>
        ''' Created empty on first read, so ProcessPermission can call Permits.HasPermission without
        ''' a null check.
        ''' </summary>
        <Runtime.Serialization.IgnoreDataMember()> _
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property Permits As Permits
            Get
                If _Permits Is Nothing Then _Permits = New Permits()
                Return _Permits
            End Get
        End Property

        ''' <summary>
        ''' Every change to the permit collection is announced as Permits; no parent links are
        ''' maintained here.
        ''' </summary>
        Private Sub OnPermitsCollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _Permits.CollectionChanged
            RaisePropertyChanged("Permits")
        End Sub

#End Region 'Permits

        ''' <summary>
        ''' Assigns DataNode first, so its PropertyChanged handler is attached before the mirror is
        ''' built. Each AccessField and child AccessNode is added through the collections, so the
        ''' CollectionChanged handlers set its ParentNode to this node, and each child constructor
        ''' calls SetDataNode in turn. Example: a DataNode with 3 fields and 2 child nodes yields 3
        ''' access fields and 2 child access nodes here, each child filled the same way.
        ''' </summary>
        Private Sub SetDataNode(dataNode As DataNode)
            Me.DataNode = dataNode
            For Each dataField As DataField In dataNode.Fields
                Dim accessField As New AccessField(dataField, Me)
                Fields.Add(accessField)
            Next
            For Each dataChildNode As DataNode In dataNode.ChildNodes
                Dim accessChildNode As New AccessNode(Me, dataChildNode)
                ChildNodes.Add(accessChildNode)
            Next
        End Sub

        ''' <summary>
        ''' Adds one access field for a data field without consulting ContainsDataField, so calling
        ''' it twice with the same DataField gives two access fields.
        ''' </summary>
        Public Function AddNewAccessField(dataField As DataField) As AccessField
            Dim accessField As New AccessField(dataField, Me)
            Fields.Add(accessField)
            Return accessField
        End Function

        ''' <summary>
        ''' Constructing the child mirrors the whole subtree of dataNode; the Add then sets the
        ''' child's ParentNode to this node.
        ''' </summary>
        Public Function AddNewChildNode(dataNode As DataNode) As AccessNode
            Dim childNode As New AccessNode(Me, dataNode)
            ChildNodes.Add(childNode)
            Return childNode
        End Function

        ''' <summary>
        ''' Searches this node's fields and those of every descendant, matching by reference
        ''' identity (Is), not by key or value equality.
        ''' </summary>
        Public Function ContainsDataField(dataField As DataField) As Boolean
            Return ContainsDataField(dataField, Me)
        End Function

        ''' <summary>
        ''' Checks the given node's own fields first, then recurses into each node returned by
        ''' GetAllChildNodes, which includes child root nodes. Returns False when no field in the
        ''' subtree references dataField.
        ''' </summary>
        Private Function ContainsDataField(dataField As DataField, node As AccessNode) As Boolean
            For Each item As AccessField In node.Fields
                If item.DataField Is dataField Then
                    Return True
                End If
            Next
            For Each child As AccessNode In node.GetAllChildNodes
                If ContainsDataField(dataField, child) = True Then
                    Return True
                End If
            Next
            Return False
        End Function

#Region "AccessPermission"

        ''' <summary>
        ''' Omitted from serialization while no permission type is set (Nothing or
        ''' PermissionType.None). The setter is the deserialization path and raises
        ''' AccessPermission.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=False)> _
        <System.ComponentModel.Browsable(False)> _
        Private Property AccessPermissionData As RootPermission
            Get
                If _AccessPermission Is Nothing OrElse _AccessPermission.PermissionType = PermissionType.None Then
                    Return Nothing
                Else
                    Return _AccessPermission
                End If
            End Get
            Set(value As RootPermission)
                _AccessPermission = value
                RaisePropertyChanged("AccessPermission")
            End Set
        End Property

        Private _AccessPermission As RootPermission

        ''' <summary>
        ''' Created on first read with this node as owner. The Fields and ChildNodesData setters
        ''' read HasPermission from it on each item when filtering for a WebClient app.
        ''' </summary>
        <Runtime.Serialization.IgnoreDataMember()> _
        <System.ComponentModel.Browsable(True)> _
        <System.ComponentModel.CategoryAttribute("AccessNode")> _
        <System.ComponentModel.DescriptionAttribute("If AccessPermission is not granted to this node, its fields and child nodes are excluded from any access. All other permission settings are discarded.")> _
        <Xceed.Wpf.Toolkit.PropertyGrid.Attributes.ExpandableObjectAttribute()> _
        Public Overridable ReadOnly Property AccessPermission As RootPermission
            Get
                If _AccessPermission Is Nothing Then _AccessPermission = New RootPermission(Me)
                Return _AccessPermission
            End Get
        End Property

#End Region

#Region "Permission Properties"

        ''' <summary>
        ''' Check this to inherit the Add permission of this node from the Write permission of the parent node 
        ''' if not defined for this node. If Inherit is False, Add can be set independently from other permissions.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=False)> _
        <System.ComponentModel.Browsable(True)> _
        <System.ComponentModel.CategoryAttribute("AccessNode")> _
        <System.ComponentModel.DescriptionAttribute("Check this to inherit the add permission of this node from the write permission of the parent node if not defined for this node.")> _
        Public Overridable Property InheritAddFromWritePermission As Boolean
            Get
                Return _InheritAddFromWritePermission
            End Get
            Set(value As Boolean)
                _InheritAddFromWritePermission = value
                RaisePropertyChanged("InheritAddFromWritePermission")
            End Set
        End Property
        Private _InheritAddFromWritePermission As Boolean

        ''' <summary>
        ''' A value from this node's Permits wins; otherwise the question moves to the parent, and
        ''' for Add with InheritAddFromWritePermission set the parent is asked for Write instead.
        ''' Example: a node with no Add permit and the flag set, whose parent has no Write permit
        ''' but whose grandparent grants Write, returns True. The climb continues until some node's
        ''' Permits yield a value or an overriding implementation answers.
        ''' </summary>
        Public Overridable Function ProcessPermission(process As ProcessType) As Boolean
            Dim hasPermission As Boolean? = Permits.HasPermission(process)
            If hasPermission.HasValue = True Then
                Return CBool(hasPermission)
            ElseIf process = ProcessType.Add AndAlso InheritAddFromWritePermission = True Then
                Return ParentNode.ProcessPermission(ProcessType.Write)
            Else
                Return ParentNode.ProcessPermission(process)
            End If
        End Function

        ''' <summary>
        ''' Same resolution as the overload without arguments, but Permits are asked with the given
        ''' EmployRow, and the row is passed along at every step up.
        ''' </summary>
        Public Overridable Function ProcessPermission(employRow As GALNOTIA.EmployModel.EmployRow, process As ProcessType) As Boolean
            Dim hasPermission As Boolean? = Permits.HasPermission(employRow, process)
            If hasPermission.HasValue = True Then
                Return CBool(hasPermission)
            ElseIf process = ProcessType.Add AndAlso InheritAddFromWritePermission = True Then
                Return ParentNode.ProcessPermission(employRow, ProcessType.Write)
            Else
                Return ParentNode.ProcessPermission(employRow, process)
            End If
        End Function

        ''' <summary>
        ''' Same resolution again, with the nullable new-row and current-user flags passed to
        ''' Permits and carried unchanged up the chain.
        ''' </summary>
        Public Overridable Function ProcessPermission(isNewRow As Boolean?, currectM4User As Boolean?, process As ProcessType) As Boolean
            Dim hasPermission As Boolean? = Permits.HasPermission(isNewRow, currectM4User, process)
            If hasPermission.HasValue = True Then
                Return CBool(hasPermission)
            ElseIf process = ProcessType.Add AndAlso InheritAddFromWritePermission = True Then
                Return ParentNode.ProcessPermission(isNewRow, currectM4User, ProcessType.Write)
            Else
                Return ParentNode.ProcessPermission(isNewRow, currectM4User, process)
            End If
        End Function

        ''' <summary>
        ''' These wrappers fix the process type and are computed afresh on every call, unlike the
        ''' Can properties below.
        ''' </summary>
        Public Function ReadPermission() As Boolean
            Return ProcessPermission(ProcessType.Read)
        End Function

        Public Function ReadPermission(employRow As GALNOTIA.EmployModel.EmployRow) As Boolean
            Return ProcessPermission(employRow, ProcessType.Read)
        End Function

        Public Function ReadPermission(isNewRow As Boolean?, currectM4User As Boolean?) As Boolean
            Return ProcessPermission(isNewRow, currectM4User, ProcessType.Read)
        End Function

        Public Function WritePermission(employRow As GALNOTIA.EmployModel.EmployRow) As Boolean
            Return ProcessPermission(employRow, ProcessType.Write)
        End Function

        ''' <summary>
        ''' Computed on first read and kept for the life of the node; later changes to Permits,
        ''' InheritAddFromWritePermission or the parent chain do not change the value returned.
        ''' CanExport, CanHistory, CanAdd and CanDelete follow the same pattern.
        ''' </summary>
        Private _CanWrite As Boolean?
        <Runtime.Serialization.IgnoreDataMember()> _
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property CanWrite As Boolean
            Get
                If Not _CanWrite.HasValue Then
                    _CanWrite = ProcessPermission(ProcessType.Write)
                End If
                Return _CanWrite.Value
            End Get
        End Property

        Private _CanExport As Boolean?
        '''<summary>Returns the value for ProcessType.Export</summary>
        Public Function ExportPermission() As Boolean
            Return ProcessPermission(ProcessType.Export)
        End Function
        Public Function ExportPermission(employRow As GALNOTIA.EmployModel.EmployRow) As Boolean
            Return ProcessPermission(employRow, ProcessType.Export)
        End Function
        <Runtime.Serialization.IgnoreDataMember()> _
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property CanExport As Boolean
            Get
                If Not _CanExport.HasValue Then
                    _CanExport = ProcessPermission(ProcessType.Export)
                End If
                Return _CanExport.Value
            End Get
        End Property

        Private _CanHistory As Boolean?
        Public Function HistoryPermission(employRow As GALNOTIA.EmployModel.EmployRow) As Boolean
            Return ProcessPermission(employRow, ProcessType.History)
        End Function
        <Runtime.Serialization.IgnoreDataMember()> _
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property CanHistory As Boolean
            Get
                If Not _CanHistory.HasValue Then
                    _CanHistory = ProcessPermission(ProcessType.History)
                End If
                Return _CanHistory.Value
            End Get
        End Property

        Private _CanAdd As Boolean?
        Public Function AddPermission() As Boolean
            Return ProcessPermission(ProcessType.Add)
        End Function
        Public Function AddPermission(employRow As GALNOTIA.EmployModel.EmployRow) As Boolean
            Return ProcessPermission(employRow, ProcessType.Add)
        End Function
        ''' <summary>
        ''' Goes through AddPermission, so InheritAddFromWritePermission applies as in
        ''' ProcessPermission.
        ''' </summary>
        <Runtime.Serialization.IgnoreDataMember()> _
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property CanAdd As Boolean
            Get
                If Not _CanAdd.HasValue Then _CanAdd = AddPermission()
                Return _CanAdd.Value
            End Get
        End Property

        Private _CanDelete As Boolean?
        Public Function DeletePermission(employRow As GALNOTIA.EmployModel.EmployRow) As Boolean
            Return ProcessPermission(employRow, ProcessType.Delete)
        End Function
        <Runtime.Serialization.IgnoreDataMember()> _
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property CanDelete As Boolean
            Get
                If Not _CanDelete.HasValue Then
                    _CanDelete = ProcessPermission(ProcessType.Delete)
                End If
                Return _CanDelete.Value
            End Get
        End Property

        ''' <summary>
        ''' True when at least one field of this node or of any descendant reached through
        ''' ChildNodes grants Read; the answer comes from the per-node cache in
        ''' CanProcessAnyChildField.
        ''' </summary>
        <Runtime.Serialization.IgnoreDataMember()> _
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property CanReadAnyChildField As Boolean
            Get
                Return CanProcessAnyChildField(ProcessType.Read)
            End Get
        End Property

        <Runtime.Serialization.IgnoreDataMember()> _
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property CanWriteAnyChildField As Boolean
            Get
                Return CanProcessAnyChildField(ProcessType.Write)
            End Get
        End Property

        <Runtime.Serialization.IgnoreDataMember()> _
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property CanExportAnyChildField As Boolean
            Get
                Return CanProcessAnyChildField(ProcessType.Export)
            End Get
        End Property

        ''' <summary>
        ''' A Static local in an instance method, so VB keeps one dictionary per node; each process
        ''' type is evaluated once and then served from it, even if permissions change later. The
        ''' loop stops at the first field whose ProcessPermission is True. Example: fields F1
        ''' (False), F2 (True), F3: F3 is never evaluated and True is stored; with no fields at all
        ''' the nullable stays empty and False is stored.
        ''' </summary>
        Private Function CanProcessAnyChildField(process As ProcessType) As Boolean
            Static permissionByProcessType As New Dictionary(Of ProcessType, Boolean)
            If permissionByProcessType.ContainsKey(process) = True Then
                Return permissionByProcessType(process)
            End If
            Dim hasPermission As Boolean?
            For Each field As AccessField In AllChildFields
                If field.ProcessPermission(process) = True Then
                    hasPermission = True
                    Exit For
                End If
            Next
            If Not hasPermission.HasValue Then
                hasPermission = False
            End If
            permissionByProcessType.Add(process, CBool(hasPermission))
            Return CBool(hasPermission)
        End Function

        ''' <summary>
        ''' Built once on first read and not refreshed, so fields added or removed afterwards are
        ''' not reflected. Order is this node's fields, then for each child node its fields followed
        ''' by its descendants', depth-first; ChildRootNodes of a root-node type are not walked
        ''' here.
        ''' </summary>
        Private _AllChildFields As List(Of AccessField)
        <Runtime.Serialization.IgnoreDataMember()> _
        <System.ComponentModel.Browsable(False)> _
        Public ReadOnly Property AllChildFields As List(Of AccessField)
            Get
                If _AllChildFields Is Nothing Then
                    _AllChildFields = New List(Of AccessField)
                    AddChildFields(_AllChildFields)
                End If
                Return _AllChildFields
            End Get
        End Property
        ''' <summary>
        ''' Recurses by calling AddChildFields on each child directly, not its AllChildFields, so no
        ''' caches are created on the children while this list is built.
        ''' </summary>
        Private Sub AddChildFields(childFields As List(Of AccessField))
            childFields.AddRange(Fields)
            For Each node As AccessNode In ChildNodes
                node.AddChildFields(childFields)
            Next
        End Sub

        ''' <summary>
        ''' Builds a text trace of where Read is decided: an undefined entry defers to the parent, a
        ''' defined one ends the trace with "Header (type)", and a conditional one adds its entry
        ''' and continues with the parent's trace. Example: a conditional child over a parent with
        ''' an unconditional definition gives "ChildHeader (T1), ParentHeader (T2)". Any other
        ''' IsDefinedType value throws.
        ''' </summary>
        <Runtime.Serialization.IgnoreDataMember()> _
        <System.ComponentModel.Browsable(True)> _
        <System.ComponentModel.CategoryAttribute("PermissionTree")> _
        <System.ComponentModel.DescriptionAttribute("Shows all access tree items with read permission that might be applied on runtime. If multiple items are displayed, only the last one is without conditions, while the preceding ones might not meet runtime conditions.")> _
        Public Overridable ReadOnly Property ReadPermissionTree As String
            Get
                Select Case Me.Permits.IsDefinedType(ProcessType.Read)
                    Case IsDefinedType.Undefined
                        Return ParentNode.ReadPermissionTree
                    Case IsDefinedType.Defined
                        Return Me.Header & " (" & Me.Permits.DefinedPermissionType(ProcessType.Read).ToString & ")"
                    Case IsDefinedType.DefinedWithConditions
                        Return Me.Header & " (" & Me.Permits.DefinedPermissionType(ProcessType.Read).ToString & "), " & Me.ParentNode.ReadPermissionTree
                    Case Else
                        Throw New Exception("Unexpected IsDefinedType: " & Me.Permits.IsDefinedType(ProcessType.Read).ToString)
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Same walk as ReadPermissionTree, for Write.
        ''' </summary>
        <Runtime.Serialization.IgnoreDataMember()> _
        <System.ComponentModel.Browsable(True)> _
        <System.ComponentModel.CategoryAttribute("PermissionTree")> _
        <System.ComponentModel.DescriptionAttribute("Shows all access tree items with write permission that might be applied on runtime. If multiple items are displayed, only the last one is without conditions, while the preceding ones might not meet runtime conditions.")> _
        Public Overridable ReadOnly Property WritePermissionTree As String
            Get
                Select Case Me.Permits.IsDefinedType(ProcessType.Write)
                    Case IsDefinedType.Undefined
                        Return ParentNode.WritePermissionTree
                    Case IsDefinedType.Defined
                        Return Me.Header & " (" & Me.Permits.DefinedPermissionType(ProcessType.Write).ToString & ")"
                    Case IsDefinedType.DefinedWithConditions
                        Return Me.Header & " (" & Me.Permits.DefinedPermissionType(ProcessType.Write).ToString & "), " & Me.ParentNode.WritePermissionTree
                    Case Else
                        Throw New Exception("Unexpected IsDefinedType: " & Me.Permits.IsDefinedType(ProcessType.Write).ToString)
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Same walk for Add; unlike ProcessPermission it does not switch to the parent's Write
        ''' when InheritAddFromWritePermission is set.
        ''' </summary>
        <Runtime.Serialization.IgnoreDataMember()> _
        <System.ComponentModel.Browsable(True)> _
        <System.ComponentModel.CategoryAttribute("PermissionTree")> _
        <System.ComponentModel.DescriptionAttribute("Shows all access tree items with add permission that might be applied on runtime. If multiple items are displayed, only the last one is without conditions, while the preceding ones might not meet runtime conditions.")> _
        Public Overridable ReadOnly Property AddPermissionTree As String
            Get
                Select Case Me.Permits.IsDefinedType(ProcessType.Add)
                    Case IsDefinedType.Undefined
                        Return Me.ParentNode.AddPermissionTree
                    Case IsDefinedType.Defined
                        Return Me.Header & " (" & Me.Permits.DefinedPermissionType(ProcessType.Add).ToString & ")"
                    Case IsDefinedType.DefinedWithConditions
                        Return Me.Header & " (" & Me.Permits.DefinedPermissionType(ProcessType.Add).ToString & "), " & Me.ParentNode.AddPermissionTree
                    Case Else
                        Throw New Exception("Unexpected IsDefinedType: " & Me.Permits.IsDefinedType(ProcessType.Add).ToString)
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Same walk as ReadPermissionTree, for Delete.
        ''' </summary>
        <Runtime.Serialization.IgnoreDataMember()> _
        <System.ComponentModel.Browsable(True)> _
        <System.ComponentModel.CategoryAttribute("PermissionTree")> _
        <System.ComponentModel.DescriptionAttribute("Shows all access tree items with delete permission that might be applied on runtime. If multiple items are displayed, only the last one is without conditions, while the preceding ones might not meet runtime conditions.")> _
        Public Overridable ReadOnly Property DeletePermissionTree As String
            Get
                Select Case Me.Permits.IsDefinedType(ProcessType.Delete)
                    Case IsDefinedType.Undefined
                        Return Me.ParentNode.DeletePermissionTree
                    Case IsDefinedType.Defined
                        Return Me.Header & " (" & Me.Permits.DefinedPermissionType(ProcessType.Delete).ToString & ")"
                    Case IsDefinedType.DefinedWithConditions
                        Return Me.Header & " (" & Me.Permits.DefinedPermissionType(ProcessType.Delete).ToString & "), " & Me.ParentNode.DeletePermissionTree
                    Case Else
                        Throw New Exception("Unexpected IsDefinedType: " & Me.Permits.IsDefinedType(ProcessType.Delete).ToString)
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Same walk as ReadPermissionTree, for Export.
        ''' </summary>
        <Runtime.Serialization.IgnoreDataMember()> _
        <System.ComponentModel.Browsable(True)> _
        <System.ComponentModel.CategoryAttribute("PermissionTree")> _
        <System.ComponentModel.DescriptionAttribute("Shows all access tree items with export permission that might be applied on runtime. If multiple items are displayed, only the last one is without conditions, while the preceding ones might not meet runtime conditions.")> _
        Public Overridable ReadOnly Property ExportPermissionTree As String
            Get
                Select Case Me.Permits.IsDefinedType(ProcessType.Export)
                    Case IsDefinedType.Undefined
                        Return Me.ParentNode.ExportPermissionTree
                    Case IsDefinedType.Defined
                        Return Me.Header & " (" & Me.Permits.DefinedPermissionType(ProcessType.Export).ToString & ")"
                    Case IsDefinedType.DefinedWithConditions
                        Return Me.Header & " (" & Me.Permits.DefinedPermissionType(ProcessType.Export).ToString & "), " & Me.ParentNode.ExportPermissionTree
                    Case Else
                        Throw New Exception("Unexpected IsDefinedType: " & Me.Permits.IsDefinedType(ProcessType.Export).ToString)
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Same walk as ReadPermissionTree, for History.
        ''' </summary>
        <Runtime.Serialization.IgnoreDataMember()> _
        <System.ComponentModel.Browsable(True)> _
        <System.ComponentModel.CategoryAttribute("PermissionTree")> _
        <System.ComponentModel.DescriptionAttribute("Shows all access tree items with history permission that might be applied on runtime. If multiple items are displayed, only the last one is without conditions, while the preceding ones might not meet runtime conditions.")> _
        Public Overridable ReadOnly Property HistoryPermissionTree As String
            Get
                Select Case Me.Permits.IsDefinedType(ProcessType.History)
                    Case IsDefinedType.Undefined
                        Return Me.ParentNode.HistoryPermissionTree
                    Case IsDefinedType.Defined
                        Return Me.Header & " (" & Me.Permits.DefinedPermissionType(ProcessType.History).ToString & ")"
                    Case IsDefinedType.DefinedWithConditions
                        Return Me.Header & " (" & Me.Permits.DefinedPermissionType(ProcessType.History).ToString & "), " & Me.ParentNode.HistoryPermissionTree
                    Case Else
                        Throw New Exception("Unexpected IsDefinedType: " & Me.Permits.IsDefinedType(ProcessType.History).ToString)
                End Select
            End Get
        End Property

#End Region 'Permission Properties

#Region "ExcludeFromNavigationTree"

        Private _ExcludeFromNavigationTree As Boolean

        ''' <summary>
        ''' The setter raises the change on every assignment, without comparing to the old value.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=False)> _
        <System.ComponentModel.Browsable(True)> _
        <System.ComponentModel.CategoryAttribute("AccessNode")> _
        <System.ComponentModel.DescriptionAttribute("Check this to exclude this node from automatically created navigation tree.")> _
        Public Overridable Property ExcludeFromNavigationTree As Boolean
            Get
                Return _ExcludeFromNavigationTree
            End Get
            Set(value As Boolean)
                _ExcludeFromNavigationTree = value
                RaisePropertyChanged("ExcludeFromNavigationTree")
            End Set
        End Property

#End Region

#Region "AddToJoins"

        ''' <summary>
        ''' Not serialized and raises no PropertyChanged. Setting True also sets it on the parent,
        ''' whose setter does the same, so the ancestor chain becomes True; the change check stops
        ''' the climb at the first ancestor already True. Setting False affects only this node.
        ''' Example: setting it on a grandchild sets the grandchild, its parent and the grandparent,
        ''' unless the parent was already True, in which case the grandparent is not touched.
        ''' </summary>
        <Runtime.Serialization.IgnoreDataMember()> _
        <System.ComponentModel.Browsable(False)> _
        Public Property AddToJoins As Boolean
            Get
                Return _AddToJoins
            End Get
            Set(value As Boolean)
                If _AddToJoins <> value Then
                    _AddToJoins = value
                    If _AddToJoins = True AndAlso Me.ParentNode IsNot Nothing Then
                        Me.ParentNode.AddToJoins = True
                    End If
                End If
            End Set
        End Property
        Private _AddToJoins As Boolean

#End Region

#Region "WriteEmptyRecords"

        ''' <summary>
        ''' Starts as Undefined, so a node inherits WriteEmptyRecords from its parent until a value
        ''' is set.
        ''' </summary>
        Private _WriteEmptyRecordsSetting As GALNOTIA.Types.ThreeStateType = GALNOTIA.Types.ThreeStateType.Undefined

        ''' <summary>
        ''' The setter raises WriteEmptyRecords, the derived value, rather than the setting's own
        ''' name; descendants that inherit through WriteEmptyRecords raise nothing.
        ''' </summary>
        <Runtime.Serialization.DataMemberAttribute(EmitDefaultValue:=False)>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.CategoryAttribute("AccessNode")>
        <System.ComponentModel.DescriptionAttribute("Can define value of WriteEmptyRecords. WriteEmptyRecords of ParentNode is used if undefined.")>
        Public Property WriteEmptyRecordsSetting As GALNOTIA.Types.ThreeStateType
            Get
                Return _WriteEmptyRecordsSetting
            End Get
            Set(value As GALNOTIA.Types.ThreeStateType)
                _WriteEmptyRecordsSetting = value
                RaisePropertyChanged("WriteEmptyRecords")
            End Set
        End Property

        <Runtime.Serialization.IgnoreDataMember()>
        <System.ComponentModel.Browsable(True)>
        <System.ComponentModel.CategoryAttribute("AccessNode")>
        <System.ComponentModel.DescriptionAttribute("Definition if records without field values or all fields set to default values are written to database.")>
        <System.ComponentModel.ReadOnly(True)>
        Public Overridable ReadOnly Property WriteEmptyRecords As Boolean
            Get
                ' Yes and No decide here; any other value, including Undefined, defers to the
                ' parent. Example: child Undefined, parent No, grandparent Yes gives False,
                ' because the parent decides first.
                Select Case _WriteEmptyRecordsSetting
                    Case GALNOTIA.Types.ThreeStateType.Yes
                        Return True
                    Case GALNOTIA.Types.ThreeStateType.No
                        Return False
                    Case Else
                        Return Me.ParentNode.WriteEmptyRecords
                End Select
            End Get
        End Property

#End Region

    End Class

End Namespace
