' Talks to a remote license service over HTTP by posting JSON request objects and reading typed
' JSON results. M4Adapter picks the base address and appends one fixed API path per operation. It
' then hands the request to a fresh ServiceAdapter, whose type argument decides what the response
' body is deserialized into. Calls block until the response arrives, and network or JSON errors
' reach the caller as exceptions.
Imports System.Net.Http
Imports System.Text
Imports GALNOTIA.App
Imports Newtonsoft.Json

Namespace Service
Public Class PublishLicenseRequest

    Public Property License As GALNOTIA.App.License
    Public Property VersionKey As String
    Public Property PublishKey As String

End Class

Public Class LicenseRegistrationRequest

    Public Property LicenseID As Guid
    Public Property RegistrationKey As String

End Class

''' <summary>
''' Posts any object as JSON and reads the response body back as T. Each M4Adapter call builds a new
''' adapter, but adapters of the same T share one HttpClient.
''' </summary>
Public Class ServiceAdapter(Of T)

    Private Shared _httpClient As HttpClient

    Private ReadOnly Property HttpClient As HttpClient
        Get
            If _httpClient Is Nothing Then _httpClient = New HttpClient
            Return _httpClient
        End Get
    End Property

    Public Function PostWebObject(address As String, input As Object) As T
        Dim json As String
        Dim stringContent As StringContent = Nothing
        Dim message As HttpResponseMessage = Nothing
        Dim result As T
        Try
            json = JsonConvert.SerializeObject(input)
            stringContent = New StringContent(json, Encoding.UTF8, "application/json")
            ' PostAsync and ReadAsStringAsync are waited on through Result, so the calling thread
            ' blocks for the whole round trip. A failure inside either task surfaces from Result
            ' as an AggregateException.
            message = HttpClient.PostAsync(address, stringContent).Result
            result = DirectCast(JsonConvert.DeserializeObject(message.Content.ReadAsStringAsync().Result, GetType(T)), T)
        Catch ex As Exception
            Throw ex
        Finally
            ' The response and the request content are disposed on both success and failure, while
            ' the shared HttpClient is kept.
            If message IsNot Nothing Then message.Dispose()
            If stringContent IsNot Nothing Then stringContent.Dispose()
        End Try

        Return result
    End Function

End Class

Public Class LicenseRegistrationResult
    Inherits ServiceResult

    Public Property NotFound As Boolean

End Class


Public Class LicenseValidationRequest

    Public Property LicenseID As Guid
    Public Property LicenseKey As String
    Public Property RegistrationKey As String

End Class


Public Class LicenseValidationResult
    Inherits ServiceResult

    ''' <summary>
    ''' Newtonsoft keeps this initial value when the response JSON has no RegistrationStatus field.
    ''' </summary>
    Public Property RegistrationStatus As LicenseRegistrationStatus = LicenseRegistrationStatus.None
    Public Property LicenseKeyChanged As Boolean

End Class

Public Class SessionRequest

    Public Property SessionID As Guid
    Public Property AddressKey As String
    Public Property Version As String

End Class

Public Class M4Adapter

    Private Const DOMAIN_NAME = "https://licenseservice.example"

    ''' <summary>
    ''' AppSettings.ServiceAddress when set, else DOMAIN_NAME.
    ''' </summary>
    Private Shared ReadOnly Property ServiceAddress As String
        Get
            ' In Visual Basic a Nothing string also equals "", so an unset setting falls back to
            ' the built-in address as well.
            If M4App.AppSettings.ServiceAddress = "" Then Return DOMAIN_NAME
            Return M4App.AppSettings.ServiceAddress
        End Get
    End Property

    ''' <summary>
    ''' The operations differ only in path and expected result type. The returned object holds
    ''' whatever the service's JSON fills in, with defaults for any missing fields.
    ''' </summary>
    Public Shared Function ValidateLicense(validationRequest As LicenseValidationRequest) As LicenseValidationResult

        Dim serviceAdapter As ServiceAdapter(Of LicenseValidationResult) = New ServiceAdapter(Of LicenseValidationResult)

        Return serviceAdapter.PostWebObject($"{ServiceAddress}/api/validatelicense", validationRequest)

    End Function

    Public Shared Function RegisterLicense(request As LicenseRegistrationRequest) As LicenseRegistrationResult

        Dim serviceAdapter As ServiceAdapter(Of LicenseRegistrationResult) = New ServiceAdapter(Of LicenseRegistrationResult)

        Return serviceAdapter.PostWebObject($"{ServiceAddress}/api/registerlicense", request)

    End Function

    Public Shared Function SetSession(request As SessionRequest) As ServiceResult

        Dim serviceAdapter As ServiceAdapter(Of ServiceResult) = New ServiceAdapter(Of ServiceResult)

        Return serviceAdapter.PostWebObject($"{ServiceAddress}/api/setsession", request)

    End Function

    Public Shared Function SendException(request As SendExceptionRequest) As ServiceResult

        Dim serviceAdapter As ServiceAdapter(Of ServiceResult) = New ServiceAdapter(Of ServiceResult)

        Return serviceAdapter.PostWebObject($"{ServiceAddress}/api/sendexception", request)

    End Function

End Class

End Namespace
