' Loads every stored license into a bindable collection when constructed and offers commands to
' add a license from an XML file and to remove expired ones, plus a public method to remove the
' selected license. Each removal deletes the record through the license data adapter first and
' only then drops its view from the collection. Adding deserializes the file, replaces an entry
' with the same LicenseID after confirmation, saves it, and then calls RegisterAndRefresh. That
' method registers non-multi-server licenses with the service and recomputes validation. The
' command handlers catch exceptions and show them in a message instead of letting them escape.
Imports M4CreatorView.ApplicationModel
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.App
Imports GALNOTIA.Service
Imports GALNOTIA.DataAdapter
Imports M4View.Common
Imports M4View.Messaging
Imports GALNOTIA.Dialogs
Imports GALNOTIA.Tools
Imports System.IO
Imports System.Collections.ObjectModel

Namespace Global.M4CreatorView.License
''' <summary>
''' View for managing licenses.
''' </summary>
Public Class LicenseControlView
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "INotifyPropertyChanged Members"
    ''' <summary>
    ''' Property changed event.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raise the property changed event.
    ''' </summary>
    ''' <param name="propertyName">Name of the property (use nameof).</param>
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Create new instance
    ''' </summary>
    Public Sub New()
        ' Loading runs directly in the constructor without a try block, so a failure while reading
        ' licenses propagates to whoever creates the view.
        SetLicenses()
    End Sub

    ' Load licenses
    Private Sub SetLicenses()
        ' A fresh collection replaces any earlier one, and the read-only Licenses property exposes
        ' this same instance.
        _Licenses = New ObservableCollection(Of LicenseView)
        Dim allLicenses As List(Of GALNOTIA.App.License)
        Dim licenseItem As LicenseView

        ' Each stored license is wrapped in its own LicenseView, and the views keep the order the
        ' adapter returns.
        allLicenses = GALNOTIA.DataAdapter.LicenseDataAdapter.ReadAllLicenses()
        For Each currentLicense As GALNOTIA.App.License In allLicenses
            licenseItem = New LicenseView(currentLicense)
            _Licenses.Add(licenseItem)
        Next
    End Sub
#End Region

#Region "Licenses"
    ''' <summary>
    ''' Collection of all currently known licenses.
    ''' </summary>
    Public ReadOnly Property Licenses As ObservableCollection(Of LicenseView)
        Get
            Return _Licenses
        End Get
    End Property
    Private _Licenses As ObservableCollection(Of LicenseView)

    ''' <summary>
    ''' Selected license
    ''' </summary>
    Public Property SelectedLicense As LicenseView
        Get
            Return _SelectedLicense
        End Get
        Set(ByVal value As LicenseView)
            _SelectedLicense = value
            ' The literal name must match the property name, or bound views will not refresh the
            ' selection.
            RaisePropertyChanged("SelectedLicense")
        End Set
    End Property
    Private _SelectedLicense As LicenseView

    ''' <summary>
    ''' Remove expired licenses command.
    ''' </summary>
    Public ReadOnly Property RemoveExpiredCommand As CommandView
        Get
            If _RemoveExpiredCommand Is Nothing Then
                ' The command is created on first access, and every later access returns that same
                ' instance.
                _RemoveExpiredCommand = New CommandView(AddressOf OnRemoveExpired)
            End If
            Return _RemoveExpiredCommand
        End Get
    End Property

    ' Remove expired licenses
    Private Sub OnRemoveExpired(ByVal parameter As Object)
        Try
            RemoveExpired()
        Catch ex As Exception
            MessageView.Show("Exception in LicenseManagerView.OnRemoveExpired: " & ex.Message, ex)
        End Try
    End Sub
    Private _RemoveExpiredCommand As CommandView

    Private Sub RemoveExpired()
        Dim licenseItem As LicenseView
        ' Taking only the Date part of the server time makes the check whole-day. A license ending
        ' yesterday at 23:00 is earlier than today 00:00 and counts as expired. One ending today
        ' at 00:00 or later is kept.
        Dim Now As Date = GALNOTIA.M4App.DBAdapter.ServerTime.Date
        Dim RemoveLicenses As List(Of LicenseView)
        RemoveLicenses = New List(Of LicenseView)

        ' Expired items are gathered first and removed in a second loop, because removing from a
        ' collection while enumerating it with For Each throws.
        For Each licenseItem In Licenses
            If licenseItem.License.EndDate < Now Then
                RemoveLicenses.Add(licenseItem)
            End If
        Next

        ' The count chooses the prompt. Zero shows an info message and stops. One asks a singular
        ' question. More shows the number formatted with the invariant culture, for example
        ' "Remove 3 expired licenses?". Only an explicit No cancels.
        Select Case RemoveLicenses.Count
            Case 0
                MessageView.Show("No expired licenses found.")
                Exit Sub
            Case 1
                If MessageView.Show("Remove one expired license?", M4View.Messaging.MessageButtons.YesNo) = M4View.Messaging.MessageResult.No Then
                    Exit Sub
                End If
            Case Else
                If MessageView.Show("Remove " & RemoveLicenses.Count.ToString(GALNOTIA.M4App.InvariantCulture) & " expired licenses?", M4View.Messaging.MessageButtons.YesNo) = M4View.Messaging.MessageResult.No Then
                    Exit Sub
                End If
        End Select

        ' If a delete throws partway through, the licenses already handled are gone from both the
        ' store and the list, and the remaining ones stay.
        For Each licenseItem In RemoveLicenses
            GALNOTIA.DataAdapter.LicenseDataAdapter.DeleteLicense(licenseItem.License.LicenseID)
            Licenses.Remove(licenseItem)
        Next
    End Sub


    ''' <summary>
    ''' Remove selected license.
    ''' </summary>
    Public Sub RemoveLicense()
        ' This is a plain public method rather than a command, so it checks for a missing
        ' selection itself.
        If SelectedLicense Is Nothing Then
            MessageView.Show("No license selected!", M4View.Messaging.MessageButtons.OK, M4View.Messaging.MessageSeverity.Info)
            Exit Sub
        End If

        If MessageView.Show("Remove license " & SelectedLicense.License.Title & "?", M4View.Messaging.MessageButtons.YesNo) = M4View.Messaging.MessageResult.No Then
            Exit Sub
        End If

        GALNOTIA.DataAdapter.LicenseDataAdapter.DeleteLicense(SelectedLicense.License.LicenseID)
        Licenses.Remove(SelectedLicense)
    End Sub

    ''' <summary>
    ''' Add license command.
    ''' </summary>
    Public ReadOnly Property AddLicenseCommand As CommandView
        Get
            If _AddLicenseCommand Is Nothing Then
                _AddLicenseCommand = New CommandView(AddressOf OnAddLicense)
            End If
            Return _AddLicenseCommand
        End Get
    End Property

    ' Add license
    Private Sub OnAddLicense(ByVal parameter As Object)
        Try
            AddLicense()
        Catch ex As Exception
            MessageView.Show("Exception in LicenseManagerView.OnAddLicense: " & ex.Message, ex)
        End Try
    End Sub
    Private _AddLicenseCommand As CommandView

    ' Add license
    Private Sub AddLicense()
        Dim FileDialogProperties As New FileDialogProperties
        Dim FileName As String
        Dim newLicense As GALNOTIA.App.License
        Dim licenseItem As LicenseView
        Dim LicenseViewToReplace As LicenseView = Nothing

        FileDialogProperties.Title = "Add and Register License"
        FileDialogProperties.Filter = "XML documents (.xml)|*.xml"
        ' File.Exists returns False for an empty or Nothing path, so cancelling the dialog does
        ' nothing.
        FileName = FileDialogView.ShowOpenDialog(FileDialogProperties)

        If System.IO.File.Exists(FileName) Then
            newLicense = New XMLSerializer(Of GALNOTIA.App.License)().GetObjectFromFile(FileName)

            ' Lookup license
            For Each licenseItem In _Licenses
                ' LicenseID alone decides whether the license is a duplicate. Yes marks the
                ' existing view for replacement, while No aborts the whole add before anything is
                ' saved.
                If licenseItem.License.LicenseID = newLicense.LicenseID Then
                    If MessageView.Show("The license " & newLicense.Title & " is already loaded." & vbNewLine &
                                        "Replace the existing license data with the data from " & FileName & "?",
                                        M4View.Messaging.MessageButtons.YesNo) = M4View.Messaging.MessageResult.Yes Then
                        LicenseViewToReplace = licenseItem
                        Exit For
                    Else
                        Exit Sub
                    End If
                End If
            Next

            ' Replace
            If LicenseViewToReplace IsNot Nothing Then
                ' The old view is removed and the new one is appended, so a replaced license moves
                ' to the end of the list.
                _Licenses.Remove(LicenseViewToReplace)
            End If

            ' Save and register license
            licenseItem = New LicenseView(newLicense)
            _Licenses.Add(licenseItem)
            GALNOTIA.DataAdapter.LicenseDataAdapter.SaveLicense(newLicense)

            RegisterAndRefresh(licenseItem)
        End If
    End Sub

    ' Register and refresh
    Public Sub RegisterAndRefresh(ByVal licenseView As LicenseView)

        ' Register if not a multi-server license
        ' Set registration status message if any
        If Not licenseView.License.MultiServer Then
            ' Multi-server licenses skip registration and keep whatever status message they
            ' already had. NotFound wins over an exception message, and a result with neither
            ' clears the message to Nothing.
            Dim RegistrationResult As GALNOTIA.Service.LicenseRegistrationResult = RegisterLicense(licenseView.License)
            If RegistrationResult.NotFound Then
                licenseView.RegistrationStatusMessage = "License not found on registration."
            ElseIf RegistrationResult.ExceptionMessage <> "" Then
                licenseView.RegistrationStatusMessage = "Registration exception: " & RegistrationResult.ExceptionMessage
            Else
                licenseView.RegistrationStatusMessage = Nothing
            End If
        End If

        ' Validate and refresh status
        licenseView.License.RefreshValidationResult()
        ' The license's validation result is refreshed first so that RefreshStatus reads the
        ' current result.
        licenseView.RefreshStatus()
    End Sub

    ' Register license on M4Service
    Private Function RegisterLicense(ByVal license As GALNOTIA.App.License) As LicenseRegistrationResult
        Dim Request As New GALNOTIA.Service.LicenseRegistrationRequest
        Dim RegistrationKey As String

        ' Get registration key if it exists
        RegistrationKey = GALNOTIA.DataAdapter.LicenseDataAdapter.GetRegistrationKey(license.LicenseID)

        'Register
        Request.LicenseID = license.LicenseID
        ' The key is whatever the adapter returns for this LicenseID and is passed on unchanged.
        ' The service call's result is returned to RegisterAndRefresh as is.
        Request.RegistrationKey = RegistrationKey
        Return GALNOTIA.Service.M4Adapter.RegisterLicense(Request)
    End Function
#End Region

End Class
End Namespace
