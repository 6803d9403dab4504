' Derives per-machine identifiers from a network hardware address. GetPhysicalAddress chooses one
' address and caches it in a Static local. Each hash function hashes that address once with
' SHA-256 through SHAHashProvider and caches the result for the life of the process. The two hash
' functions differ only in the string passed to the provider's constructor.
Imports System.Net.NetworkInformation
Imports GALNOTIA.Encryption

Namespace Tools
  Public Class Network

    Public Shared Function GetPhysicalAddress() As String
      Static networkInterfaceName As String = ""
      Dim tempName As String

      If networkInterfaceName = "" Then
        For Each networkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
          tempName = networkInterface.GetPhysicalAddress.ToString
          ' Keeping the string-wise greatest address makes the choice independent of enumeration
          ' order. If no interface reports an address, the cached value stays "" and the scan
          ' repeats on every call.
          If tempName > networkInterfaceName Then
            networkInterfaceName = tempName
          End If
        Next
      End If

      Return networkInterfaceName
    End Function

    Public Shared Function GetExceptionHash() As String

      Static hashGuid As String = ""
      Dim sha256Guid As SHAHashProvider
      Dim physicalAddress As String

      If hashGuid = "" Then
        sha256Guid = New SHAHashProvider("EXCEPTION")
        physicalAddress = GetPhysicalAddress()
        hashGuid = sha256Guid.GetHash(physicalAddress, SHAProviderType.SHA256)
      End If

      Return hashGuid
    End Function

    Public Shared Function GetSessionHash() As String

      Static sessionGuid As String = ""
      Dim sha256Guid As SHAHashProvider
      Dim physicalAddress As String

      If sessionGuid = "" Then
        sha256Guid = New SHAHashProvider("SESSION")
        physicalAddress = GetPhysicalAddress()
        sessionGuid = sha256Guid.GetHash(physicalAddress, SHAProviderType.SHA256)
      End If

      Return sessionGuid
    End Function

  End Class
End Namespace
