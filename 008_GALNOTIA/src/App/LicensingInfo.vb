' Summarizes the effective licenses for the running app into one snapshot: the total of licensed
' users, whether any active license is unlimited, how many fail IsActive, and how many other
' sessions are connected. GetInfo builds the snapshot from the shared EffectiveLicenses list and
' the session table. Info caches it process-wide and rebuilds it only while the cached one reports
' no database connection. LicensingMessage and IsLicensed read the snapshot's flags and counts and
' cache their own answers on that instance.
Imports GALNOTIA.Tools

Namespace App

Public Class LicensingInfo
    Public Property NoDBConnection As Boolean
    Public Property NoLicenses As Boolean
    Public Property LicensedUsers As Integer
    Public Property UnlimitedUsers As Boolean
    Public Property ConnectedUsers As Integer
    Public Property InvalidLicenses As Integer
    Public Property Exception As Boolean

    Private Shared _EffectiveLicenses As List(Of LicenseInfo)
    Public Shared ReadOnly Property EffectiveLicenses() As List(Of LicenseInfo)
        Get
            ' Stays Nothing until a DB adapter exists and the app type is BackOffice. Once loaded, the
            ' list is kept for the life of the process.
            If _EffectiveLicenses Is Nothing AndAlso M4App.DBAdapter IsNot Nothing AndAlso M4App.AppSettings.M4AppType = ApplicationModel.M4AppType.BackOffice Then
                _EffectiveLicenses = DataAdapter.LicenseDataAdapter.ReadEffectiveLicenses
            End If
            Return _EffectiveLicenses
        End Get
    End Property

    Public ReadOnly Property LicensingMessage() As String
        Get
            ' In Visual Basic, comparing Nothing with "" is True, so the first read builds the
            ' message; a lookup that returns an empty string is redone on every read.
            If _LicensingMessage = "" Then
                _LicensingMessage = GetLicenseMessage()
            End If
            Return _LicensingMessage
        End Get
    End Property
    Private _LicensingMessage As String
    Private Function GetLicenseMessage() As String
        ' Flags are checked in priority order, so an exception hides every count and a missing
        ' connection hides the no-licenses case.
        If Exception Then
            Return Resources.GetString("ExprExceptionLoadingLicenses")
        ElseIf NoDBConnection Then
            Return Resources.GetString("ExprNoDBConnectionLicensesMessage")
        ElseIf NoLicenses Then
            Return Resources.GetString("ExprNoLicensesAvailable")
        ElseIf UnlimitedUsers Then
            Return Resources.GetString("ExprUnlimitedUsersLicensed", "[ConnectedUsers]", ConnectedUsers.ToString)
        Else
            ' Example: 5 licensed and 2 connected gives n = 3, and the message reports 5 licensed
            ' with 2 free; 3 licensed and 3 connected gives n = 0 and the no-free-licenses text.
            Dim n As Integer = LicensedUsers - ConnectedUsers
            If n > 0 Then
                Dim parameters As New Dictionary(Of String, String)
                parameters.Add("[NumberLicensed]", LicensedUsers.ToString)
                parameters.Add("[NumberFreeLicenses]", (n - 1).ToString)

                Return Resources.GetString("ExprFreeLicenses", parameters)
            Else
                Return Resources.GetString("ExprNoFreeLicenses", "[NumberLicensed]", LicensedUsers.ToString)
            End If
        End If
    End Function

    Public ReadOnly Property IsLicensed As Boolean
        Get
            ' NoDBConnection is checked on every read and never cached, while the rest is fixed on
            ' first read; UnlimitedUsers wins over counts, and 4 licensed with 4 connected gives
            ' freeUsers 0 and False.
            If NoDBConnection Then
                Return False
            Else
                If Not _IsLicensed.HasValue Then
                    If UnlimitedUsers Then
                        _IsLicensed = True
                    Else
                        Dim freeUsers As Integer = LicensedUsers - ConnectedUsers
                        If freeUsers > 0 Then
                            _IsLicensed = True
                        Else
                            _IsLicensed = False
                        End If
                    End If
                End If
                Return _IsLicensed.Value
            End If
        End Get
    End Property
    Private _IsLicensed As Boolean?

#Region "Shared methods"
    Public Shared ReadOnly Property Info() As LicensingInfo
        Get
            ' A snapshot with NoDBConnection is rebuilt on each read, so licensing recovers once a
            ' DB adapter exists; any other snapshot, including one with Exception set, is kept for
            ' the process.
            If _LicensingInfo Is Nothing OrElse _LicensingInfo.NoDBConnection Then
                _LicensingInfo = GetInfo()
            End If
            Return _LicensingInfo
        End Get
    End Property
    Private Shared _LicensingInfo As LicensingInfo
    Private Shared Function GetInfo() As LicensingInfo
        Dim result As New LicensingInfo
        Try
            ' Nothing here means either no DB adapter or a non-BackOffice app, and both are
            ' reported as NoDBConnection.
            If EffectiveLicenses Is Nothing Then
                result.NoDBConnection = True
                Return result
            ElseIf EffectiveLicenses.Count = 0 Then
                result.NoLicenses = True
                Return result
            End If

            For Each licenseInfo As LicenseInfo In EffectiveLicenses
                With licenseInfo.License
                    ' Inactive licenses only add to InvalidLicenses; one active license without a
                    ' user count sets UnlimitedUsers, while counts from other active licenses are
                    ' still summed.
                    If .IsActive Then
                        If .NumberUsers.HasValue Then
                            result.LicensedUsers += .NumberUsers.Value
                        Else
                            result.UnlimitedUsers = True
                        End If
                    Else
                        result.InvalidLicenses += 1
                    End If
                End With
            Next

            ' Counted last, so if anything above throws, ConnectedUsers stays 0 and the counts
            ' gathered so far remain on the result with Exception set.
            result.ConnectedUsers = DataAdapter.SessionAdapter.GetNumberOfOtherSessions(M4App.Session.SessionID)
        Catch ex As System.Exception
            result.Exception = True
        End Try
        Return result
    End Function
#End Region


End Class
End Namespace
