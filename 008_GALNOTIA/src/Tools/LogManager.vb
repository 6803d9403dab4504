' Stores log entries as rows of an M4Log table through the application's DB adapter. Each public
' overload replaces missing text with a bracketed placeholder and passes its values to WriteToDB.
' WriteToDB builds a parameterised INSERT, cuts each text to the adapter's maximum string size and
' executes it. Nothing is stored while M4App.DBAdapter is unset. A failed insert is reported to
' the Windows Application event log instead of being thrown to the caller.
Imports GALNOTIA.Exceptions

Namespace Tools
  Public Class LogManager

    Public Shared Sub LogInfo(message As String)
      If message Is Nothing Then message = "[no message]"
      WriteToDB(message, Nothing, Nothing, ExceptionSeverity.Info)
    End Sub

    Public Shared Sub LogWarning(message As String)
      If message Is Nothing Then message = "[no message]"
      WriteToDB(message, Nothing, Nothing, ExceptionSeverity.Warning)
    End Sub

    Public Shared Sub LogException(message As String)
      If message Is Nothing Then message = "[no message]"
      WriteToDB(message, Nothing, Nothing, ExceptionSeverity.Exception)
    End Sub

    ''' <summary>
    ''' A StandardException supplies its own Message, TechnicalMessage, InternalMessage and
    ''' Severity. Any other exception is stored with severity Exception, its Message as text and its
    ''' full ToString output as technical text. A null argument is not a StandardException, so it
    ''' takes the second path with the placeholder message and an empty technical text.
    ''' </summary>
    Public Shared Sub LogException(exception As Exception)
      Dim m4Exception As StandardException
      Dim exceptionMessage As String
      Dim exceptionTechnicalMessage As String

      exceptionTechnicalMessage = ""
      If exception Is Nothing Then
        exceptionMessage = "[no exception message]"
      Else
        exceptionMessage = exception.Message
        exceptionTechnicalMessage = exception.ToString()
      End If

      If TypeOf exception Is StandardException Then
        m4Exception = exception
        WriteToDB(m4Exception.Message, m4Exception.TechnicalMessage, m4Exception.InternalMessage, m4Exception.Severity)

      Else
        WriteToDB(exceptionMessage, exceptionTechnicalMessage, Nothing, ExceptionSeverity.Exception)
      End If

    End Sub

    ''' <summary>
    ''' The two messages are joined on separate lines: "Save failed" and an inner "Timeout" become
    ''' "Save failed", a line break, then "InnerException: Timeout". The inner exception's full
    ''' ToString goes to the technical column.
    ''' </summary>
    Public Shared Sub LogException(message As String, innerException As Exception)
      Dim innerExceptionMessage As String
      Dim innerExceptionTechnicalMessage As String

      innerExceptionTechnicalMessage = ""
      If message Is Nothing Then message = "[no message]"

      If innerException Is Nothing Then
        innerExceptionMessage = "[no exception message]"
      Else
        innerExceptionMessage = innerException.Message
        innerExceptionTechnicalMessage = innerException.ToString
      End If

      WriteToDB(message & vbNewLine & "InnerException: " & innerExceptionMessage,
                              innerExceptionTechnicalMessage, Nothing, ExceptionSeverity.Exception)
    End Sub

    Public Shared Sub LogMessage(message As String, exceptionLevel As ExceptionSeverity)
      If message Is Nothing Then message = "[no message]"
      WriteToDB(message, Nothing, Nothing, exceptionLevel)
    End Sub

    ''' <summary>
    ''' Unlike the other overloads, this one also fills in placeholders for missing technical and
    ''' internal text, so it never passes null for those columns.
    ''' </summary>
    Public Shared Sub LogMessage(message As String, technicalMessage As String,
                                  internalMessage As String, exceptionLevel As ExceptionSeverity)
      If message Is Nothing Then message = "[no message]"
      If technicalMessage Is Nothing Then technicalMessage = "[no technical Message]"
      If internalMessage Is Nothing Then internalMessage = "[no internal Message]"
      WriteToDB(message, technicalMessage, internalMessage, exceptionLevel)
    End Sub

    Private Shared Sub WriteToDB(message As String, technicalMessage As String,
                                  internalMessage As String, exceptionLevel As ExceptionSeverity)
      ' Returning here means entries logged before the adapter is assigned are silently dropped.
      If M4App.DBAdapter Is Nothing Then Return

      ' Table and column names are wrapped in the adapter's own quote characters, while the values
      ' travel as typed parameters.
      Dim leftQuote As String = M4App.DBAdapter.LeftQuote
      Dim rightQuote As String = M4App.DBAdapter.RightQuote

      Try
        Dim tempSQL As String

        tempSQL = "INSERT INTO " & leftQuote & "M4Log" & rightQuote
        tempSQL &= vbNewLine & "(" & leftQuote & "M4ID" & rightQuote & ","
        tempSQL &= vbNewLine & leftQuote & "M4User" & rightQuote & ","
        tempSQL &= vbNewLine & leftQuote & "Severity" & rightQuote & ","
        tempSQL &= vbNewLine & leftQuote & "Message" & rightQuote & ","
        tempSQL &= vbNewLine & leftQuote & "TechnicalMessage" & rightQuote & ","
        tempSQL &= vbNewLine & leftQuote & "InternalMessage" & rightQuote & ")"
        tempSQL &= vbNewLine & "VALUES(@M4ID, @M4User, @ExceptionLevel, @Message, @TechnicalMessage, @InternalMessage)"

        Dim dbCommand As New GALNOTIA.DBInterface.DBCommand(tempSQL)
        Dim param As GALNOTIA.DBInterface.Parameter

        param = New GALNOTIA.DBInterface.Parameter
        param.DataType = ApplicationModel.DataType.GUIDData
        param.Name = "@M4ID"
        ' Each row gets a fresh GUID key, so identical messages logged twice still produce
        ' distinct rows.
        param.Value = Guid.NewGuid
        dbCommand.Parameters.Add(param)

        param = New GALNOTIA.DBInterface.Parameter
        param.DataType = ApplicationModel.DataType.StringData
        param.Name = "@M4User"
        param.Value = M4App.UserFullName
        dbCommand.Parameters.Add(param)

        param = New GALNOTIA.DBInterface.Parameter
        param.DataType = ApplicationModel.DataType.StringData
        param.Name = "@ExceptionLevel"
        ' The severity is stored as the enum member's name, so ExceptionSeverity.Warning is
        ' written as "Warning".
        param.Value = exceptionLevel.ToString()
        dbCommand.Parameters.Add(param)

        ' Text longer than MaxStringSize is cut to that many characters: with a limit of 4000, a
        ' 5000-character message keeps its first 4000. Null compares equal to "" in Visual Basic,
        ' so null short-circuits this check and passes through untouched.
        If message <> "" AndAlso message.Length > M4App.DBAdapter.MaxStringSize Then
          message = message.Substring(0, M4App.DBAdapter.MaxStringSize)
        End If

        param = New GALNOTIA.DBInterface.Parameter
        param.DataType = ApplicationModel.DataType.StringData
        param.Name = "@Message"
        param.Value = message
        dbCommand.Parameters.Add(param)

        If technicalMessage <> "" AndAlso technicalMessage.Length > M4App.DBAdapter.MaxStringSize Then
          technicalMessage = technicalMessage.Substring(0, M4App.DBAdapter.MaxStringSize)
        End If

        param = New GALNOTIA.DBInterface.Parameter
        param.DataType = ApplicationModel.DataType.StringData
        param.Name = "@TechnicalMessage"
        param.Value = technicalMessage
        dbCommand.Parameters.Add(param)

        If internalMessage <> "" AndAlso internalMessage.Length > M4App.DBAdapter.MaxStringSize Then
          internalMessage = internalMessage.Substring(0, M4App.DBAdapter.MaxStringSize)
        End If

        param = New GALNOTIA.DBInterface.Parameter
        param.DataType = ApplicationModel.DataType.StringData
        param.Name = "@InternalMessage"
        param.Value = internalMessage
        dbCommand.Parameters.Add(param)

        'Execute query
        M4App.DBAdapter.Execute(dbCommand)

      Catch ex As Exception
        'Log error to local Windows Event Log file
        Using log As New EventLog
          ' The empty inner catch swallows any event-log failure, so the logging call still
          ' returns normally. Only the message text reaches the event log, not the technical or
          ' internal text.
          Try
            log.Source = "Application"
            log.WriteEntry("GALNOTIA exception: " & message)
          Catch
          End Try
        End Using
      End Try
    End Sub

  End Class
End Namespace
