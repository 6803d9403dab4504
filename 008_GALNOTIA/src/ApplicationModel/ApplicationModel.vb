' Root of the application-model tree: it has no parent and returns itself as AppModel, so every
' descendant's AppModel lookup ends here. Its sub-models are created lazily on first read, and all
' except Roles and Version receive this instance. DataMember Order fixes their sequence in the
' serialized output. Changes inside Version and GroupReader are re-raised under a prefixed name,
' and the group reader's class definition is serialized through a private property that leaves it
' out while it is empty. Intro runs after both construction and deserialization, so both paths end
' with IsMandatory set.
Imports GALNOTIA.Tools


Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Security
Imports System.Security.Cryptography
Imports System.Reflection
Imports System.Runtime.Serialization.Formatters.Binary
Imports GALNOTIA.ApplicationModel
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes


Namespace ApplicationModel

<DataContract()>
Public Class AppModel
    Inherits AppModelItem


#Region "Properties"

    ''' <summary>
    ''' Because the field is WithEvents, assigning a new object detaches the handler from the old
    ''' one and attaches it to the new one.
    ''' </summary>
    Private WithEvents _Version As AppModelVersion

    <DataMember(Order:=0)>
    <Browsable(True)>
    <Category("AppModel")>
    <Description("Version of application model.")>
    <ExpandableObject>
    Public Property Version As AppModelVersion
        Get
            ' Created lazily, so a model deserialized without a version still reads a non-null
            ' value.
            If _Version Is Nothing Then
                _Version = New AppModelVersion
            End If
            Return _Version
        End Get
        Set(value As AppModelVersion)
            _Version = value
            RaisePropertyChanged("Version")
        End Set
    End Property

    Private Sub OnVersionPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _Version.PropertyChanged
        ' Goes through the two-argument overload, which keeps the inner sender and passes this
        ' prefixed name to ancestors without adding a type prefix.
        RaisePropertyChanged(sender, "Version." & e.PropertyName)
    End Sub

    Private _IsLife As Boolean
    <DataMember(EmitDefaultValue:=False, Order:=1)>
    <Browsable(True)>
    <Category("AppModel")>
    <Description("If application model is life it will be applied to the client.")>
    Public Property IsLife As Boolean
        Get
            Return _IsLife
        End Get
        Set(value As Boolean)
            _IsLife = value
            RaisePropertyChanged("IsLife")
        End Set
    End Property


    Private _Key As String
    <DataMember(EmitDefaultValue:=False, Order:=2)>
    <Browsable(True)>
    <Category("AppModel")>
    <Description("Defined key must match AppModelKey in AppSettings. Otherwise model won't be applied to client.")>
    Public Property AppModelKey As String
        Get
            ' Reading the key writes the default back into the field, so an unset or empty key
            ' becomes none and is then serialized as none.
            If _Key = "" Then _Key = "none"
            Return _Key
        End Get
        Set(value As String)
            _Key = value
            RaisePropertyChanged("AppModelKey")
        End Set
    End Property


    Private _LibraryInfo As LibraryInfo
    <DataMember()>
    <Browsable(False)>
    Public Property LibraryInfo As LibraryInfo
        Get
            ' Created on demand; descendants' ToXML passes this object to the serializer.
            If _LibraryInfo Is Nothing Then
                _LibraryInfo = New LibraryInfo
            End If
            Return _LibraryInfo
        End Get
        Set(value As LibraryInfo)
            _LibraryInfo = value
        End Set
    End Property

    <IgnoreDataMember()>
    <Browsable(False)>
    Public Overrides ReadOnly Property AppModel As AppModel
        Get
            ' Ends the parent-chain recursion of the base AppModel property.
            Return Me
        End Get
    End Property


    Private WithEvents _Roles As Roles

    <DataMember(Order:=3)>
    <Browsable(False)>
    Public Property Roles As Roles
        Get
            If _Roles Is Nothing Then
                _Roles = New Roles
            End If
            Return _Roles
        End Get
        Set(value As Roles)
            ' The reference check avoids a notification when the same collection is assigned
            ' again.
            If _Roles Is value Then Return
            _Roles = value
            RaisePropertyChanged("Roles")
        End Set
    End Property

    Private Sub OnRolesCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _Roles.CollectionChanged
        ' Adding or removing roles is reported as a change of the Roles property itself.
        RaisePropertyChanged("Roles")
    End Sub


    Private _DataModel As DataModel


    <DataMember(Order:=5)>
    <Browsable(False)>
    Public Property DataModel As DataModel
        Get
            If _DataModel Is Nothing Then
                ' Receives this instance, like the other lazily created sub-models below; apart
                ' from ComponentModel, their setters raise no notification.
                _DataModel = New DataModel(Me)
            End If
            Return _DataModel
        End Get
        Set(value As DataModel)
            _DataModel = value
        End Set
    End Property


    Private _SelectionModel As SelectionModel
    <DataMember(Order:=6)>
    <Browsable(False)>
    Public Property SelectionModel As SelectionModel
        Get
            If _SelectionModel Is Nothing Then
                _SelectionModel = New SelectionModel(Me)
            End If
            Return _SelectionModel
        End Get
        Set(value As SelectionModel)
            _SelectionModel = value
        End Set
    End Property


    Private _AccessModel As AccessModel

    <DataMember(Order:=7)>
    <Browsable(False)>
    Public Property AccessModel As AccessModel
        Get
            If _AccessModel Is Nothing Then
                _AccessModel = New AccessModel(Me)
            End If
            Return _AccessModel
        End Get
        Set(value As AccessModel)
            _AccessModel = value
        End Set
    End Property

    Private _NewsGroups As NewsGroups
    <DataMember(Order:=8)>
    <Browsable(False)>
   Public Property NewsGroups As NewsGroups
      Get
         If _NewsGroups Is Nothing Then
            _NewsGroups = New NewsGroups(Me)
         End If
         Return _NewsGroups
      End Get
      Set(value As NewsGroups)
         _NewsGroups = value
      End Set
   End Property


   Private _ComponentModel As ComponentModel
    <Browsable(False)>
    <DataMember(Order:=9)>
    Public Property ComponentModel As ComponentModel
        Get
            If _ComponentModel Is Nothing Then _ComponentModel = New ComponentModel(Me)
            Return _ComponentModel
        End Get
        Set(value As ComponentModel)
            If _ComponentModel Is value Then Return
            _ComponentModel = value
            RaisePropertyChanged("ComponentModel")
        End Set
    End Property

    ''' <summary>
    ''' Carries GroupReader through serialization at position 4. Returning Nothing for a missing or
    ''' empty definition lets EmitDefaultValue drop the element.
    ''' </summary>
    <DataMember(EmitDefaultValue:=False, Order:=4)>
    <Browsable(False)>
    Private Property GroupReaderData As ClassDefinition
    Get
      If (_GroupReader Is Nothing OrElse _GroupReader.IsEmpty) Then Return Nothing
      Return _GroupReader
    End Get
    Set(value As ClassDefinition)
         _GroupReader = value
         ' Gives an incoming definition the same RequiredTypeData that the GroupReader getter
         ' gives a newly created one.
         If value IsNot Nothing Then _GroupReader.RequiredTypeData = GetType(IGroupReader)
         RaisePropertyChanged("GroupReader")
    End Set
  End Property


    Private WithEvents _GroupReader As ClassDefinition
    <IgnoreDataMember()>
    <Browsable(True)>
    <Category("AppModel")>
    <Description("Reads user groups. Must implement M4.ApplicationModel.IGroupReader.")>
    <ExpandableObject>
    Public Property GroupReader As ClassDefinition
        Get
            ' On first read, a definition with a fixed name and this model is created and bound to
            ' IGroupReader.
            If _GroupReader Is Nothing Then
            _GroupReader = New ClassDefinition("GroupReader", Me)
         _GroupReader.RequiredTypeData = GetType(IGroupReader)
            End If
            Return _GroupReader
        End Get
        Set(value As ClassDefinition)
            ' Unlike the private serialization setter, this sets no required type and raises
            ' nothing.
            _GroupReader = value
        End Set
    End Property
    Private Sub OnGroupReaderPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _GroupReader.PropertyChanged
        RaisePropertyChanged(sender, "GroupReader." & e.PropertyName)
    End Sub

    Private _GroupReaderObject As IGroupReader
    <Browsable(False)>
    <IgnoreDataMember()>
    Public ReadOnly Property GroupReaderObject As IGroupReader
        Get
            ' An undefined reader yields Nothing without calling GetObject.
            If Not GroupReader.IsDefined Then Return Nothing
            If _GroupReaderObject Is Nothing Then
                ' The result is kept, so once GetObject returns an object, later reads reuse it
                ' instead of creating another.
                _GroupReaderObject = GroupReader.GetObject
            End If
            Return _GroupReaderObject
        End Get
    End Property
#End Region

#Region "Intro"

    Sub New()
        ' Passing Nothing leaves the root without a parent.
        MyBase.New(Nothing)
        Intro()
    End Sub

    ''' <summary>
    ''' The data-contract serializer does not run constructors, so this repeats the constructor's
    ''' setup after deserialization.
    ''' </summary>
    <OnDeserialized>
    Private Sub OnDeserialized(context As StreamingContext)
        Intro()
    End Sub

    Private Sub Intro()
        ' The root model is always marked mandatory, whatever value was stored.
        IsMandatory = True
    End Sub

#End Region

#Region "Methods"

    Public Sub SetNewGuid()
        ' Replaces GuidData with a new random Guid.
        GuidData = Guid.NewGuid
    End Sub


#End Region

End Class

End Namespace
