' Pairs a license with its registration key, and reports unlimited users whenever the license
' leaves its user count unset.
Imports GALNOTIA.EmployModel

Namespace App
Public Class LicenseInfo
    Public Property License As License
    Public Property RegistrationKey As String

    Public ReadOnly Property UnlimitedUsers As Boolean
        Get
            If Not License.NumberUsers Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property
End Class
End Namespace
