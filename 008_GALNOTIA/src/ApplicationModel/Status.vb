' Tracks the outcome of database operations for data model items. StandardFieldsStatus is a
' collection of DBStatusPair entries found by Guid with a linear scan. DBStatusData keeps a
' status, a message and a timestamp; SetStatus updates all three together, private data-member
' properties carry them through serialization, and read-only public properties show them in a
' property grid.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace ApplicationModel
''' <summary>Contains information about a collection of <see cref="T:DBStatusPair"/> objects.</summary>
<CollectionDataContract()>
Public Class StandardFieldsStatus
    Inherits ObservableCollection(Of DBStatusPair)

    ''' <summary>
    ''' Returns on the first entry with a matching Guid; False for an empty collection.
    ''' </summary>
    Public Function ContainsStatus(ByVal guid As Guid) As Boolean
        For Each Item As DBStatusPair In Me
            If Item.Guid = guid Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Does not check for an existing Guid, so adding the same item twice creates duplicates, and
    ''' lookups then find only the first.
    ''' </summary>
    Public Sub AddStatus(ByVal dataModelItem As DataModelItem)
        Dim NewItem As New DBStatusPair(dataModelItem)
        Add(NewItem)
    End Sub

    ''' <summary>
    ''' Default indexer returns Nothing when no entry matches, so callers must check the result.
    ''' </summary>
    Default Public ReadOnly Property Status(ByVal guid As Guid) As DBStatusPair
        Get
            For Each Item As DBStatusPair In Me
                If Item.Guid = guid Then
                    Return Item
                End If
            Next
            Return Nothing
        End Get
    End Property

End Class

<DataContract()> Public Class DBStatusData : Inherits DataObject

    ''' <summary>
    ''' A new object starts as Added with the message "Added." and no date, matching
    ''' SetStatus(Added) except for the timestamp.
    ''' </summary>
    Private _Status As DBStatus = DBStatus.Added
    Private _StatusDate As Nullable(Of Date)
    Private _Message As String = "Added."

    ''' <summary>
    ''' Header and Message both read the same field.
    ''' </summary>
    <Browsable(False)> <IgnoreDataMember()> Public ReadOnly Property Header() As String
        Get
            Return _Message
        End Get
    End Property

    ''' <summary>
    ''' Maps each listed status to a fixed message; any other DBStatus value throws, e.g. an integer
    ''' cast to DBStatus that has no named member.
    ''' </summary>
    Public Sub SetStatus(ByVal newStatus As DBStatus)
        Dim NewMessage As String
        Select Case newStatus
            Case DBStatus.NotNeeded
                NewMessage = "Not needed."
            Case DBStatus.Added
                NewMessage = "Added."
            Case DBStatus.Changed
                NewMessage = "Changed."
            Case DBStatus.Created
                NewMessage = "Created."
            Case DBStatus.WillBeCreatedWithFirstColumn
                NewMessage = "Will be created with first column."
            Case DBStatus.Altered
                NewMessage = "Altered."
            Case DBStatus.CreationAborted
                NewMessage = "Creation aborted."
            Case DBStatus.NegativeResultIgnored
                NewMessage = "Negative result ignored."
            Case DBStatus.Exception
                NewMessage = "Exception."
            Case DBStatus.Verified
                NewMessage = "Verified."
            Case DBStatus.Refuted
                NewMessage = "Refuted."
            Case Else
                Throw New System.Exception("DBStatusData.SetStatus. Unexpected DBStatus: " & newStatus.ToString() & ".")
        End Select
        ' Delegates so that status, message and date always change together.
        SetStatus(newStatus, NewMessage)
    End Sub

    Public Sub SetStatus(ByVal newStatus As DBStatus, ByVal message As String)
        StatusData = newStatus
        MessageData = message
        ' Stamps the local current time on every call, even when the status is unchanged.
        StatusDateData = Now
    End Sub

    ''' <summary>
    ''' The setter raises "Status", the public name, so grid bindings refresh.
    ''' </summary>
    <Browsable(False)> <DataMember(EmitDefaultValue:=False)>
    Private Property StatusData() As DBStatus
        Get
            Return _Status
        End Get
        Set(ByVal value As DBStatus)
            _Status = value
            RaisePropertyChanged("Status")
        End Set
    End Property

    <Browsable(True)> <Category("DBStatusData")> <IgnoreDataMember()> <[ReadOnly](True), Description("Status of database object.")> Public ReadOnly Property Status() As DBStatus
        Get
            Return _Status
        End Get
    End Property

    <Browsable(False)> <IgnoreDataMember()> Public ReadOnly Property IsStatusOk() As Boolean
        Get
            ' Only Created, Altered, Verified and NotNeeded count as OK; Added, Changed,
            ' WillBeCreatedWithFirstColumn, NegativeResultIgnored and Exception are neither OK nor
            ' a warning.
            If Status = DBStatus.Created OrElse Status = DBStatus.Altered OrElse Status = DBStatus.Verified OrElse Status = DBStatus.NotNeeded Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    <Browsable(False)> <IgnoreDataMember()> Public ReadOnly Property IsStatusWarning() As Boolean
        Get
            ' Only CreationAborted and Refuted count as warnings.
            If Status = DBStatus.CreationAborted OrElse Status = DBStatus.Refuted Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' No EmitDefaultValue here, so the date is written even when it is null.
    ''' </summary>
    <Browsable(False)> <DataMember()>
    Private Property StatusDateData() As Nullable(Of Date)
        Get
            Return _StatusDate
        End Get
        Set(ByVal value As Nullable(Of Date))
            _StatusDate = value
            RaisePropertyChanged("StatusDate")
        End Set
    End Property

    <Browsable(True)> <Category("DBStatusData")> <IgnoreDataMember()> <[ReadOnly](True), Description("Status date and time.")> Public ReadOnly Property StatusDate As Nullable(Of Date)
        Get
            Return _StatusDate
        End Get
    End Property

    ''' <summary>
    ''' MessageData is public, so the message can be set on its own without changing the status or
    ''' date; both "Message" and "Header" are raised because both read this field.
    ''' </summary>
    <Browsable(False)> <DataMember(EmitDefaultValue:=False)>
    Public Property MessageData() As String
        Get
            Return _Message
        End Get
        Set(ByVal value As String)
            _Message = value
            RaisePropertyChanged("Message")
            RaisePropertyChanged("Header")
        End Set
    End Property

    <Browsable(True)> <[ReadOnly](True)> <Category("DBStatusData")> <IgnoreDataMember()> <Description("Status message.")> Public ReadOnly Property Message() As String
        Get
            Return _Message
        End Get
    End Property

End Class

End Namespace
