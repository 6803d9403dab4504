' Defines two exceptions that build their own messages from the data they carry and keep that data
' in public fields. Callers can then read the locked row and lock owner, or the table node and
' missing ID, without parsing the message text.
Imports GALNOTIA.Exceptions

Namespace DataAdapter
  Public Class RecordLockedException
    Inherits StandardException

    Public EmployRow As EmployModel.EmployRow
    Public LockData As LockData

    Sub New(employRow As EmployModel.EmployRow, lockData As LockData)
      MyBase.New(GetLockMessage(employRow, lockData))
      Me.EmployRow = employRow
      Me.LockData = lockData
    End Sub

    ''' <summary>
    ''' Fills the resource text with the record header, lock owner and start time. StartDate must
    ''' have a value, since .Value on an empty nullable throws while the message is being built.
    ''' </summary>
    Private Shared Function GetLockMessage(employRow As EmployModel.EmployRow, lockData As LockData) As String
      Dim replaces As New Dictionary(Of String, String)
      replaces.Add("[Record]", employRow.Header)
      replaces.Add("[User]", lockData.UserName)
      replaces.Add("[Date]", lockData.StartDate.Value.ToShortDateString)
      replaces.Add("[Time]", lockData.StartDate.Value.ToShortTimeString)
      Return Tools.Resources.GetString("ExprRecordLockedByAt", replaces)
    End Function

  End Class

  Public Class RecordNotFoundException
    Inherits StandardException

    Public M4ID As Guid?
    Public DataNode As ApplicationModel.DataNode

    Sub New(dataNode As ApplicationModel.DataNode, M4ID As Guid?)
      ' An M4ID of Nothing prints as empty text, because a nullable without a value converts to an
      ' empty string.
      MyBase.New("Table:  " & dataNode.TableName & " M4ID: " & M4ID.ToString & vbCrLf & "Record not found.")
      Me.M4ID = M4ID
      Me.DataNode = dataNode
    End Sub

  End Class
End Namespace
