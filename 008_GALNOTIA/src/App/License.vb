' Models a license record that is serialized as a data contract and edited in a property grid,
' where every settable property raises PropertyChanged. Whether a license counts as active is
' worked out in three steps. First, the period status is computed from the server date. Second, an
' integrity check rehashes the signed fields with each version key and compares the result with
' LicenseKey. Third, a registration result is fetched from the external validation service. Each
' step is computed on first read and cached on the instance, and only the validation result has a
' public refresh.
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes
Imports GALNOTIA.Encryption
Imports GALNOTIA.Service
Imports GALNOTIA.Tools

Namespace App


<DataContract>
Public Class License
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raises PropertyChanged with this instance as sender; the overload below lets a caller name a
    ''' different sender.
    ''' </summary>
    Protected Overridable Overloads Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    Protected Overridable Overloads Sub RaisePropertyChanged(sender As Object, ByVal propertyName As String)
        RaiseEvent PropertyChanged(sender, New PropertyChangedEventArgs(propertyName))
    End Sub

    <DataMember, Browsable(True), [ReadOnly](True), Category("License"), Description("LicenseID Guid. Used to identify license."), PropertyOrder(0)>
    Public Property LicenseID As Guid
        Get
            ' A Guid equal to Nothing is Guid.Empty, so an unset ID gets a fresh Guid on first
            ' read without raising PropertyChanged; GetPropertiesString reads this property, so
            ' hashing a new license fixes its ID.
            If _LicenseID = Nothing Then
                _LicenseID = Guid.NewGuid
            End If
            Return _LicenseID
        End Get
        Set(value As Guid)
            _LicenseID = value
            RaisePropertyChanged("LicenseID")
        End Set
    End Property
    Private _LicenseID As Guid

    ''' <summary>
    ''' Holds the value GetIsUnaltered compares the computed hash against; it is not itself part of
    ''' the hashed string.
    ''' </summary>
    <DataMember, Browsable(True), [ReadOnly](True), Category("License"), Description("License key. Used to validate license."), PropertyOrder(0)>
    Public Property LicenseKey As String
        Get
            Return _LicenseKey
        End Get
        Set(value As String)
            _LicenseKey = value
            RaisePropertyChanged("LicenseKey")
        End Set
    End Property
    Private _LicenseKey As String

    <DataMember, Browsable(True), Category("License"), Description("License title."), PropertyOrder(1)>
    Public Property Title As String
        Get
            Return _Title
        End Get
        Set(value As String)
            _Title = value
            RaisePropertyChanged("Title")
        End Set
    End Property
    Private _Title As String

    <DataMember, Browsable(True), Category("License"), Description("License Message."), PropertyOrder(2)>
    Public Property Message As String
        Get
            Return _Message
        End Get
        Set(value As String)
            _Message = value
            RaisePropertyChanged("Message")
        End Set
    End Property
    Private _Message As String

    <DataMember, Browsable(True), Category("License"), Description("Date when license was issued."), PropertyOrder(3)>
    Public Property IssueDate As Date
        Get
            Return _IssueDate
        End Get
        Set(value As Date)
            _IssueDate = value
            RaisePropertyChanged("IssueDate")
        End Set
    End Property
    Private _IssueDate As Date

    <DataMember, Browsable(True), Category("License"), Description("Date from which License is valid."), PropertyOrder(4)>
    Public Property StartDate As Date
        Get
            Return _StartDate
        End Get
        Set(value As Date)
            _StartDate = value
            RaisePropertyChanged("StartDate")
        End Set
    End Property
    Private _StartDate As Date

    <DataMember, Browsable(True), Category("License"), Description("Date to which License is valid."), PropertyOrder(5)>
    Public Property EndDate As Date
        Get
            Return _EndDate
        End Get
        Set(value As Date)
            _EndDate = value
            RaisePropertyChanged("EndDate")
        End Set
    End Property
    Private _EndDate As Date

    ''' <summary>
    ''' Nothing is treated by LicensingInfo.GetInfo as unlimited users, and it is left out of
    ''' GetPropertiesString rather than written as an empty field.
    ''' </summary>
    <DataMember, Browsable(True), Category("License"), Description("Number of users License is valid for. No value for unlimited users."), PropertyOrder(6)>
    Public Property NumberUsers As Integer?
        Get
            Return _NumberUsers
        End Get
        Set(value As Integer?)
            _NumberUsers = value
            RaisePropertyChanged("NumberUsers")
        End Set
    End Property
    Private _NumberUsers As Integer?

    <DataMember, Browsable(True), Category("License"), Description("If checked no registration is required and the license can be used for an unlimited number of servers."), PropertyOrder(7)>
    Public Property MultiServer As Boolean
        Get
            Return _MultiServer
        End Get
        Set(value As Boolean)
            _MultiServer = value
            RaisePropertyChanged("MultiServer")
        End Set
    End Property
    Private _MultiServer As Boolean

    <IgnoreDataMember, Browsable(False)>
    Public ReadOnly Property PeriodStatus As LicensePeriodStatus
        Get
            ' Evaluated once per instance against the database server's date, so edits to
            ' StartDate or EndDate after the first read are not reflected here; PeriodStatusByDate
            ' gives a fresh answer.
            If Not _PeriodStatus.HasValue Then
                _PeriodStatus = PeriodStatusByDate(M4App.DBAdapter.ServerTime.Date)
            End If
            Return _PeriodStatus.Value
        End Get
    End Property
    Private _PeriodStatus As LicensePeriodStatus?
    <IgnoreDataMember, Browsable(False)>
    Public ReadOnly Property PeriodStatusByDate(statusDate As Date) As LicensePeriodStatus
        Get
            ' Both bounds are inclusive: a statusDate equal to StartDate or EndDate yields
            ' Effective, and only a date strictly before StartDate or strictly after EndDate falls
            ' outside.
            If StartDate > statusDate Then
                Return LicensePeriodStatus.NotStarted
            ElseIf EndDate < statusDate Then
                Return LicensePeriodStatus.Expired
            Else
                Return LicensePeriodStatus.Effective
            End If
        End Get
    End Property

    <IgnoreDataMember, Browsable(False)>
    Public ReadOnly Property IsUnaltered() As Boolean
        Get
            ' Cached after the first hash check with no way to reset it, so later field edits on
            ' this instance keep the earlier answer.
            If Not _IsOriginal.HasValue Then
                _IsOriginal = GetIsUnaltered()
            End If
            Return _IsOriginal.Value
        End Get
    End Property
    Private _IsOriginal As Boolean?

    <IgnoreDataMember, Browsable(False)>
    Public ReadOnly Property ValidationResult() As LicenseValidationResult
        Get
            If _ValidationResult Is Nothing Then
                _ValidationResult = GetValidationResult()
            End If
            Return _ValidationResult
        End Get
    End Property
    ''' <summary>
    ''' Re-queries the validation service and notifies bindings; PeriodStatus and IsUnaltered keep
    ''' their cached values.
    ''' </summary>
    Public Sub RefreshValidationResult()
        _ValidationResult = GetValidationResult()
        RaisePropertyChanged("ValidationResult")
    End Sub
    Private _ValidationResult As LicenseValidationResult


    ''' <summary>
    ''' Each entry seeds one SHAHashProvider in GetIsUnaltered, and a license passes if its key
    ''' matches the hash under any entry, so adding an entry accepts keys made with it while older
    ''' ones stay valid.
    ''' </summary>
    Private Function GetLicenseVersions() As List(Of String)
        Return New List(Of String) From {"LICENSE_VERSION_KEY_PLACEHOLDER"}
    End Function

    <IgnoreDataMember, Browsable(False)>
    Public ReadOnly Property IsActive As Boolean
        Get
            ' Checks run in this order and return early, so the validation service is only
            ' contacted for licenses that are in period and unaltered.
            If Not PeriodStatus = LicensePeriodStatus.Effective Then
                Return False
            End If
            If Not IsUnaltered Then
                Return False
            End If
            ' Only these three registration statuses count as active; any other value fails the
            ' license.
            If ValidationResult.RegistrationStatus = LicenseRegistrationStatus.RegisteredSelf OrElse
               ValidationResult.RegistrationStatus = LicenseRegistrationStatus.NotRequired OrElse
               ValidationResult.RegistrationStatus = LicenseRegistrationStatus.NoValidation Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Private Function GetValidationResult() As LicenseValidationResult
        Try
            ' The registration key is looked up locally by license ID and sent along with the ID
            ' and key; the service decides the registration status.
            Return M4Adapter.ValidateLicense(New LicenseValidationRequest With {.LicenseID = LicenseID, .LicenseKey = LicenseKey, .RegistrationKey = DataAdapter.LicenseDataAdapter.GetRegistrationKey(LicenseID)})
        Catch ex As Exception
            ' A failure is logged and replaced by a new default result, which is then cached like
            ' a real one until RefreshValidationResult runs.
            LogManager.LogException("Exception in License.GetValidationResult: " & ex.Message, ex)
            Return New LicenseValidationResult
        End Try
    End Function

    Private Function GetIsUnaltered() As Boolean
        Try
            ' Tries the version keys in order and stops at the first hash equal to LicenseKey; an
            ' empty list or no match gives False, and an exception is logged and also gives False.
            For Each licenseVersion In GetLicenseVersions()
                Dim hashProvider As New SHAHashProvider(licenseVersion)
                Dim key As String = hashProvider.GetHash(GetPropertiesString)
                If key = LicenseKey Then
                    Return True
                End If
            Next

            Return False
        Catch ex As Exception
            LogManager.LogException("Exception in License.GetIsUnaltered: " & ex.Message, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the exact text that is hashed, so field order, the dd-MM-yyyy invariant date format
    ''' and the pipe separator must stay as they are or existing keys stop matching; Message and
    ''' LicenseKey are excluded, so editing Message leaves the key valid.
    ''' </summary>
    Public Function GetPropertiesString() As String
        Dim result As New List(Of String)

        result.Add(LicenseID.ToString)
        result.Add(Title)
        result.Add(IssueDate.ToString("dd-MM-yyyy", M4App.InvariantCulture))
        result.Add(StartDate.ToString("dd-MM-yyyy", M4App.InvariantCulture))
        result.Add(EndDate.ToString("dd-MM-yyyy", M4App.InvariantCulture))
        ' With NumberUsers 25 and MultiServer False the string ends in the end date then
        ' |25|False, seven fields; with no value it ends in the end date then |False, six fields,
        ' so limited and unlimited licenses hash different text.
        If NumberUsers.HasValue Then
            result.Add(NumberUsers.Value.ToString(M4App.InvariantCulture))
        End If
        ' Boolean.ToString yields True or False whatever the culture.
        result.Add(MultiServer.ToString(M4App.InvariantCulture))

        Return String.Join("|", result)
    End Function

End Class
End Namespace
