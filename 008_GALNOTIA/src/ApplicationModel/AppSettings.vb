' Holds application-wide settings as a data contract: identity and version strings, permission
' flags for what the user may add, show or edit, exception-reporting switches, service, lock and
' table-naming values, and two nested definition objects. Members tagged DataMember round-trip
' through a DataContract serializer. The two nested objects are created on first read, so callers
' can use them without checking for Nothing.
Imports System.Runtime.Serialization
Namespace ApplicationModel
<DataContract>
Public Class AppSettings

  <DataMember>
  Public Property AppModelKey() As String

  <DataMember>
  Public Property AppName() As String

  <DataMember>
  Public Property DistributionVersion As String

  <DataMember>
  Public Property CanAddDBDefinitions As Boolean

  <DataMember>
  Public Property CanAddCustomConnectionString As Boolean

  <DataMember>
  Public Property CanShowPassword As Boolean

  <DataMember>
  Public Property CanEditUserName As Boolean

  <DataMember>
  Public Property CanEditDomainName As Boolean

  <DataMember>
  Public Property CanShowOptions As Boolean

  <DataMember>
  Public Property SendExceptions As Boolean
  <DataMember>
  Public Property SendFullMessage As Boolean
  <DataMember>
  Public Property SendTechnicalMessage As Boolean

  ''' <summary>
  ''' Address of the licence and exception service; empty means the address M4Adapter names.
  ''' </summary>
  <DataMember>
  Public Property ServiceAddress As String

  ''' <summary>
  ''' The BackOffice default comes from a property initializer, which a DataContract serializer
  ''' skips because it does not run constructors; a deserialized instance keeps BackOffice only if
  ''' the stored data carries that value.
  ''' </summary>
  <DataMember>
  Public Property M4AppType As M4AppType = M4AppType.BackOffice

  <DataMember>
  Public Property UseServerDate As Boolean

  <DataMember>
  Public Property LockExpireMinutes As Integer

  <DataMember>
  Public Property DefaultTableName() As String

  <DataMember>
  Public Property HistoryTableSuffix() As String

  Private _DBDefinitions As AppDBDefinitions
  <DataMember>
  Public Property DBDefinitions As AppDBDefinitions
    Get
      ' Lazy creation covers both new instances and deserialized ones whose data had no
      ' DBDefinitions entry. Assigning Nothing through the setter only means the next read builds
      ' a fresh empty object.
      If _DBDefinitions Is Nothing Then
        _DBDefinitions = New AppDBDefinitions
      End If
      Return _DBDefinitions
    End Get
    Set(ByVal value As AppDBDefinitions)
      _DBDefinitions = value
    End Set
  End Property

  Private _DefinedClassesData As DefinedClassesData
  <DataMember>
  Public Property DefinedClassesData As DefinedClassesData
    Get
      If _DefinedClassesData Is Nothing Then
        _DefinedClassesData = New DefinedClassesData
      End If
      Return _DefinedClassesData
    End Get
    Set(ByVal value As DefinedClassesData)
      _DefinedClassesData = value
    End Set
  End Property


End Class
End Namespace
