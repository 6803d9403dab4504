' Stores a finished voice call as a new row in the M4VoiceCalls table. WriteVoiceCall checks its
' argument and always inserts. InsertVoiceCall keeps a list of column names in step with
' parameters named "@" plus the same name. Both the column list and the VALUES list are generated
' from that one list, so their order always matches.
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.ConversationAdapter
Imports GALNOTIA.DBInterface

Namespace DataAdapter
  Public Class VoiceDataAdapter

    ''' <summary>
    ''' A null call throws ArgumentNullException, and every call inserts a new row without first
    ''' checking whether one already exists.
    ''' </summary>
    Public Shared Sub WriteVoiceCall(voiceCall As VoiceCall)
      If voiceCall Is Nothing Then Throw New ArgumentNullException("voiceCall")
      InsertVoiceCall(voiceCall)
    End Sub

    Private Shared Sub InsertVoiceCall(voiceCall As VoiceCall)
      Dim commandSQL As String
      Dim dbCommand As New DBCommand
      Dim parameter As Parameter
      Dim fields As New List(Of String)
      Dim leftQuote As String = M4App.DBAdapter.LeftQuote
      Dim rightQuote As String = M4App.DBAdapter.RightQuote

      ' The call's Guid becomes the row's M4ID, so writing the same call twice would reuse that
      ' key.
      fields.Add("M4ID")
      parameter = New Parameter
      parameter.DataType = DataType.GUIDData
      parameter.Name = "@M4ID"
      parameter.Value = voiceCall.Guid
      dbCommand.Parameters.Add(parameter)

      fields.Add("M4User")
      parameter = New Parameter
      parameter.Name = "@M4User"
      ' The row records the full name of the user who is logged in, not a value taken from the
      ' call.
      parameter.Value = M4App.UserFullName
      dbCommand.Parameters.Add(parameter)

      fields.Add("Bound")
      parameter = New Parameter
      parameter.Name = "@Bound"
      parameter.DataType = DataType.IntegerData
      parameter.Value = voiceCall.Bound
      dbCommand.Parameters.Add(parameter)

      fields.Add("CallID")
      parameter = New Parameter
      parameter.Name = "@CallID"
      parameter.DataType = DataType.StringData
      parameter.Value = voiceCall.CallID
      dbCommand.Parameters.Add(parameter)

      fields.Add("CallingNumber")
      parameter = New Parameter
      parameter.Name = "@CallingNumber"
      parameter.DataType = DataType.StringData
      parameter.Value = voiceCall.CallingNumber
      dbCommand.Parameters.Add(parameter)

      fields.Add("CalledNumber")
      parameter = New Parameter
      parameter.Name = "@CalledNumber"
      parameter.DataType = DataType.StringData
      parameter.Value = voiceCall.CalledNumber
      dbCommand.Parameters.Add(parameter)

      fields.Add("DeliveryDate")
      parameter = New Parameter
      parameter.Name = "@DeliveryDate"
      parameter.DataType = DataType.DateTimeData
      parameter.Value = voiceCall.DeliveryDate
      dbCommand.Parameters.Add(parameter)

      fields.Add("EstablishDate")
      parameter = New Parameter
      parameter.Name = "@EstablishDate"
      parameter.DataType = DataType.DateTimeData
      parameter.Value = voiceCall.EstablishDate
      dbCommand.Parameters.Add(parameter)

      fields.Add("ClearDate")
      parameter = New Parameter
      parameter.Name = "@ClearDate"
      parameter.DataType = DataType.DateTimeData
      parameter.Value = voiceCall.ClearDate
      dbCommand.Parameters.Add(parameter)

      ' The link to an employ record is only written when call data is attached. Then 11 columns
      ' are inserted instead of 9, and the two link columns are left out of the statement
      ' otherwise.
      If voiceCall.EmployCallData IsNot Nothing Then
        fields.Add("DataM4ID")
        parameter = New Parameter
        parameter.Name = "@DataM4ID"
        parameter.DataType = DataType.GUIDData
        parameter.Value = voiceCall.EmployCallData.EmployRow.M4ID
        dbCommand.Parameters.Add(parameter)

        fields.Add("DataAccessKey")
        parameter = New Parameter
        parameter.Name = "@DataAccessKey"
        parameter.DataType = DataType.StringData
        parameter.Value = voiceCall.EmployCallData.EmployRow.AccessNode.AccessKey
        dbCommand.Parameters.Add(parameter)
      End If

      commandSQL = "INSERT INTO " & leftQuote & "M4VoiceCalls" & rightQuote
      ' Column names are quoted through NodeDataAdapter.FormatFieldList. The VALUES list prefixes
      ' each same name with "@", which only works because every parameter above is named exactly
      ' "@" plus its column name.
      commandSQL &= vbCrLf & "(" & DataAdapter.NodeDataAdapter.FormatFieldList(fields, leftQuote, rightQuote) & ")"
      commandSQL &= vbCrLf & "VALUES(@" & String.Join("," & vbCrLf & "@", fields) & ")"
      dbCommand.CommandText = commandSQL
      M4App.DBAdapter.Execute(dbCommand)
    End Sub

  End Class
End Namespace
