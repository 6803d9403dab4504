' Wraps an App.License for data binding and turns its user count, period, validation and
' registration state into display text, a status color and a message. The three validation-derived
' properties use the same order of checks: a validation exception comes first, then a failed
' IsUnaltered check, then the registration status. These getters compute their values on every
' read and raise no notifications themselves. RefreshStatus tells bound views to read them again
' after the validation result or RegistrationStatusMessage changes. Any enum value the Select
' blocks do not list throws UnexpectedTypeException rather than falling back to a default text.
Imports M4CreatorView.ApplicationModel
Imports System.ComponentModel
Imports GALNOTIA
Imports GALNOTIA.Exceptions
Imports GALNOTIA.Service
Imports M4View.Messaging

Namespace Global.M4CreatorView.License
Public Class LicenseView
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Stores the license as given without checking it, so a Nothing license fails only when a
    ''' getter first dereferences it.
    ''' </summary>
    Public Sub New(
        license As App.License)

        Me.License = license
    End Sub

    ''' <summary>
    ''' Replacing the license raises no PropertyChanged. RefreshStatus re-announces only the
    ''' validation properties, so NumberUsersText and PeriodStatusHeader are not announced by it.
    ''' </summary>
    Public Property License As App.License

    Public ReadOnly Property NumberUsersText As String
        Get
            ' A missing user count is shown as unlimited. For example, a value of 25 renders as
            ' "25" through M4App.InvariantCulture, so the machine's locale does not change the
            ' digits.
            If License.NumberUsers.HasValue Then
                Return License.NumberUsers.Value.ToString(M4App.InvariantCulture)
            Else
                Return "Unlimited"
            End If
        End Get
    End Property

    Public ReadOnly Property PeriodStatusHeader As String
        Get
            ' Only the three listed period states produce a header; any other value reaches Case
            ' Else and throws.
            Select Case License.PeriodStatus
                Case App.LicensePeriodStatus.Effective
                    Return "Effective"
                Case App.LicensePeriodStatus.NotStarted
                    Return "Not Started"
                Case App.LicensePeriodStatus.Expired
                    Return "Expired"
                Case Else
                    Throw New UnexpectedTypeException(License.PeriodStatus)
            End Select
        End Get
    End Property

    Public ReadOnly Property ValidationStatusHeader As String
        Get
            ' The exception flag is checked before anything else. A failed validation therefore
            ' shows "Exception" even when the license is also altered or has a registration
            ' status.
            If License.ValidationResult.Exception Then
                Return "Exception"
            ElseIf Not License.IsUnaltered Then
                Return "License Is Corrupt"
            Else
                ' This branch is reached only when validation raised no exception and the license
                ' is unaltered.
                Select Case License.ValidationResult.RegistrationStatus
                    Case LicenseRegistrationStatus.None
                        Return "Unknown"
                    Case LicenseRegistrationStatus.NotFound
                        Return "Not Found"
                    Case LicenseRegistrationStatus.NotRequired
                        Return "Not Required"
                    Case LicenseRegistrationStatus.NotRegistered
                        Return "Not Registered"
                    Case LicenseRegistrationStatus.RegisteredForeign
                        Return "Different Server"
                    Case LicenseRegistrationStatus.RegisteredSelf
                        Return "Registered"
                    Case Else
                        Throw New UnexpectedTypeException(License.ValidationResult.RegistrationStatus)
                End Select
            End If
        End Get
    End Property

    ''' <summary>
    ''' Follows the same branch order as ValidationStatusHeader, so the color matches the header.
    ''' Exceptions, an altered license and RegisteredForeign are red; NotRequired and RegisteredSelf
    ''' are green; None, NotFound and NotRegistered are orange.
    ''' </summary>
    Public ReadOnly Property ValidationStatusColor As MessageStatusColor
        Get
            If License.ValidationResult.Exception Then
                Return MessageStatusColor.Red
            ElseIf Not License.IsUnaltered Then
                Return MessageStatusColor.Red
            Else
                Select Case License.ValidationResult.RegistrationStatus
                    Case LicenseRegistrationStatus.None
                        Return MessageStatusColor.Orange
                    Case LicenseRegistrationStatus.NotFound
                        Return MessageStatusColor.Orange
                    Case LicenseRegistrationStatus.NotRequired
                        Return MessageStatusColor.Green
                    Case LicenseRegistrationStatus.NotRegistered
                        Return MessageStatusColor.Orange
                    Case LicenseRegistrationStatus.RegisteredForeign
                        Return MessageStatusColor.Red
                    Case LicenseRegistrationStatus.RegisteredSelf
                        Return MessageStatusColor.Green
                    Case Else
                        Throw New UnexpectedTypeException(License.ValidationResult.RegistrationStatus)
                End Select
            End If
        End Get
    End Property

    ''' <summary>
    ''' Caller-supplied text that StatusMessage puts on its own line above the computed message.
    ''' Setting it raises no notification, so RefreshStatus must follow.
    ''' </summary>
    Public Property RegistrationStatusMessage As String

    Public ReadOnly Property StatusMessage As String
        Get
            Dim result As String

            If License.ValidationResult.Exception Then
                result = "Validation exception: " & License.ValidationResult.ExceptionMessage
            ElseIf Not License.IsUnaltered Then
                result = "License has been altered and is invalid."
            Else
                Select Case License.ValidationResult.RegistrationStatus
                    Case LicenseRegistrationStatus.None
                        result = "Online validation failed and registration status is unknown."
                    Case LicenseRegistrationStatus.NotFound
                        result = "The license was not found on the registration server."
                    Case LicenseRegistrationStatus.NotRequired
                        result = "The license is a multi server license and does not require registration."
                    Case LicenseRegistrationStatus.NotRegistered
                        result = "The license is not registered."
                    Case LicenseRegistrationStatus.RegisteredForeign
                        result = "The license is registered for different server."
                    Case LicenseRegistrationStatus.RegisteredSelf
                        result = "The license is registered."
                    Case Else
                        Throw New UnexpectedTypeException(License.ValidationResult.RegistrationStatus)
                End Select
            End If

            ' In VB, comparing a string with "" is also true for Nothing, so an unset message adds
            ' no line. For example, "Check failed" with NotRegistered gives "Check failed", a
            ' newline, then "The license is not registered."
            If RegistrationStatusMessage <> "" Then
                result = RegistrationStatusMessage & vbNewLine & result
            End If

            Return result
        End Get
    End Property

    ''' <summary>
    ''' Call this after the license is revalidated or RegistrationStatusMessage changes, so bound
    ''' views read the header, message and color again.
    ''' </summary>
    Public Sub RefreshStatus()
        RaisePropertyChanged("ValidationStatusHeader")
        RaisePropertyChanged("StatusMessage")
        RaisePropertyChanged("ValidationStatusColor")
    End Sub

#Region "INotifyPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Overridable Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Lets a caller raise the event with a sender other than this instance.
    ''' </summary>
    Protected Overridable Sub RaisePropertyChanged(sender As Object, propertyName As String)
        RaiseEvent PropertyChanged(sender, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region
End Class
End Namespace
