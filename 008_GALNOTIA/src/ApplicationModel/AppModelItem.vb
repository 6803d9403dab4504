' Base class for the nodes of an application-model tree that is serialized with data contracts.
' Each item holds a reference to its parent. Change notifications raised on an item are repeated
' on each ancestor in turn, and the AppModel property climbs the same chain to reach the root
' model. A shared known-type list lets the serializer accept the listed derived types wherever
' this base type is declared. ToXML passes the root's LibraryInfo to the serializer when a root is
' found, while Header derives a display label from Title.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Windows
Imports GALNOTIA.Tools
Imports GALNOTIA.Tools.StringFunctions
Imports Xceed.Wpf.Toolkit

Namespace ApplicationModel


    <DataContract>
    <KnownType("GetKnownTypes")>
    Public Class AppModelItem
        Inherits DataObject
        Implements ITitledListItem

        ''' <summary>
        ''' Built on the first request by GetKnownTypes and then shared by all instances.
        ''' </summary>
        Private Shared _KnownTypes As List(Of Type)

        ''' <summary>
        ''' The KnownType attribute above names this method, so the data-contract serializer calls
        ''' it to learn which derived types may appear in place of AppModelItem. The list is filled
        ''' only on the first call, and the same list object is returned after that.
        ''' </summary>
        Private Shared Function GetKnownTypes() As List(Of Type)
            If _KnownTypes Is Nothing Then
                _KnownTypes = New List(Of Type)
                _KnownTypes.Add(GetType(AppModel))
                _KnownTypes.Add(GetType(AutoIncrementProperties))
                _KnownTypes.Add(GetType(BooleanProperties))
                _KnownTypes.Add(GetType(DateProperties))
                _KnownTypes.Add(GetType(DecimalProperties))
                _KnownTypes.Add(GetType(GuidProperties))
                _KnownTypes.Add(GetType(IntegerProperties))
                _KnownTypes.Add(GetType(StringProperties))
                _KnownTypes.Add(GetType(TimeSpanProperties))
                _KnownTypes.Add(GetType(DateTimeProperties))
                _KnownTypes.Add(GetType(ImagePathProperties))
                _KnownTypes.Add(GetType(StandardDataField))
                _KnownTypes.Add(GetType(IDDataField))
                _KnownTypes.Add(GetType(DataRootNode))
                _KnownTypes.Add(GetType(AccessDataProperties))
                _KnownTypes.Add(GetType(AccessDateProperties))
                _KnownTypes.Add(GetType(AccessStringProperties))
                _KnownTypes.Add(GetType(AccessTimeSpanProperties))
            End If
            Return _KnownTypes
        End Function
        ''' <summary>
        ''' Gathers the Title of every existing item and hands that list, with the requested title,
        ''' to GetIndexedName. A Nothing collection throws ArgumentNullException, and an empty
        ''' collection passes an empty title list.
        ''' </summary>
        Public Shared Function GetNewTitle(title As String, existingItems As IEnumerable(Of AppModelItem)) As String
            Dim titles As List(Of String) = New List(Of String)
            If existingItems Is Nothing Then Throw New ArgumentNullException("existingItems")
            For Each item As AppModelItem In existingItems
                titles.Add(item.Title)
            Next
            Return GetIndexedName(title, titles)
        End Function

        ''' <summary>
        ''' Raises the plain name on this item, then on the parent with this item's type name as a
        ''' prefix. Because the parent runs this same override, each level adds its own prefix. A
        ''' Title change on a StringProperties child of an item of type X under an AppModel reaches
        ''' X as StringProperties.Title and reaches the AppModel as X.StringProperties.Title.
        ''' </summary>
        Protected Overrides Sub RaisePropertyChanged(ByVal propertyName As String)
            MyBase.RaisePropertyChanged(propertyName)
            If ParentItem IsNot Nothing Then
                ParentItem.RaisePropertyChanged(Me.GetType.Name & "." & propertyName)
            End If
        End Sub
        ''' <summary>
        ''' Unlike the one-argument overload, this forwards the original sender and the name
        ''' unchanged to every ancestor.
        ''' </summary>
        Protected Overrides Sub RaisePropertyChanged(ByVal sender As Object, ByVal propertyName As String)
            MyBase.RaisePropertyChanged(sender, propertyName)
            If ParentItem IsNot Nothing Then
                ParentItem.RaisePropertyChanged(sender, propertyName)
            End If
        End Sub

        ''' <summary>
        ''' Without a root model the XML is built from the runtime type alone; inside a model, the
        ''' root's LibraryInfo is passed as well.
        ''' </summary>
        Public Overrides Function ToXML() As String
            Dim serializer As New XMLSerializer(Of DataObject)
            If AppModel Is Nothing Then
                Return serializer.GetXML(Me, Me.GetType)
            Else
                Return serializer.GetXML(Me, Me.GetType, AppModel.LibraryInfo)
            End If
        End Function

#Region "Intro"
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Sets the field directly, so no change notification is raised for the parent.
        ''' </summary>
        Sub New(parentItem As AppModelItem)
            MyBase.New()
            _ParentItem = parentItem
        End Sub
#End Region

#Region "Properties"
        Private _ParentItem As AppModelItem
        <DataMember(EmitDefaultValue:=False)>
        <Browsable(False)>
        Public Property ParentItem As AppModelItem
            Get
                Return _ParentItem
            End Get
            Set(value As AppModelItem)
                _ParentItem = value
            End Set
        End Property

        <IgnoreDataMember()>
        <Browsable(False)>
        Public Overridable ReadOnly Property AppModel As AppModel
            Get
                If _ParentItem Is Nothing Then
                    Return Nothing
                Else
                    Return _ParentItem.AppModel
                End If
            End Get
        End Property

        Private _Title As String
        <DataMember(EmitDefaultValue:=False)>
        <Browsable(True)>
        <Category("ApplicationModelItem")>
        <Description("Short description used for labels.")>
      <PropertyGrid.Attributes.PropertyOrder(0)>
        Public Property Title As String Implements ITitledListItem.Title
            Get
                Return _Title
            End Get
            Set(value As String)
                ' VB string equality treats Nothing and an empty string as equal, so switching
                ' between the two is a no-op and raises nothing.
                If _Title = value Then Return
                ' Runs before the assignment, so the field and the notifications change only after
                ' this call returns.
                StringProperties.Validate(value, 0, 0, False, False)
                _Title = value
                RaisePropertyChanged("Title")
                ' Header is computed from Title, so bound labels need this second notification.
                RaisePropertyChanged("Header")
            End Set
        End Property
        Private _Description As String
        <DataMember(EmitDefaultValue:=False)>
        <Browsable(True)>
        <Category("ApplicationModelItem")>
        <Description("Free text.")>
      <PropertyGrid.Attributes.PropertyOrder(1)>
        Public Property Description As String
            Get
                Return _Description
            End Get
            Set(value As String)
                If _Description = value Then Return
                _Description = value
                RaisePropertyChanged("Description")
            End Set
        End Property

        <IgnoreDataMember()>
        <Browsable(False)>
        Public Overridable ReadOnly Property Header As String Implements ITitledListItem.Header
            Get
                ' An empty or Nothing title yields the full namespace-qualified type name, for
                ' example GALNOTIA.ApplicationModel.AppModel for an untitled root.
                If Title = "" Then Return Me.GetType.ToString Else Return Title
            End Get
        End Property

        Private _IsMandatory As Boolean
        <DataMember(EmitDefaultValue:=False)>
        <Browsable(False)>
        Public Property IsMandatory As Boolean
            Get
                Return _IsMandatory
            End Get
            Set(value As Boolean)
                ' There is no equality check, so assigning the current value still raises
                ' IsMandatory.
                _IsMandatory = value
                RaisePropertyChanged("IsMandatory")
            End Set
        End Property

        Private _IsReadOnly As Boolean
        <DataMember(EmitDefaultValue:=False)>
        <Browsable(False)>
        Public Property IsReadOnly As Boolean
            Get
                Return _IsReadOnly
            End Get
            Set(value As Boolean)
                _IsReadOnly = value
                RaisePropertyChanged("IsReadOnly")
            End Set
        End Property
        ''' <summary>
        ''' Runtime-only slot that serialization ignores and the grid hides; setting it raises no
        ''' notification.
        ''' </summary>
        Private _Tag As Object
        <IgnoreDataMember()>
        <Browsable(False)>
        Public Property Tag As Object
            Get
                Return _Tag
            End Get
            Set(value As Object)
                _Tag = value
            End Set
        End Property
#End Region

    End Class

End Namespace
