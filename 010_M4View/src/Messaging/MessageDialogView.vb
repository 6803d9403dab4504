' Drives a message dialog from a MessageData object. MessageData holds optional caller-set values
' and resolves them into display values through fallbacks. DisplaySeverity feeds DisplayIcon,
' DisplayTitle and ExceptionSeverity. DisplayButtons feeds DisplayDefaultResult and the visibility
' of each button. MessageDialogView logs the message when it is constructed and exposes the
' resolved values as flags and resource keys. It can also send the attached exception through
' M4Adapter and report the outcome through ExceptionSent, SendExceptionFailed and
' SendExceptionTitle.
Imports GALNOTIA
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.Exceptions
Imports GALNOTIA.Service
Imports GALNOTIA.Tools
Imports System.ComponentModel

Namespace Messaging

Public Class MessageDialogView
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    '
    ' Constructor
    '-------------
    Public Sub New(messageData As MessageData)
        If messageData Is Nothing Then
            Throw New ArgumentNullException(NameOf(messageData))
        End If

        Me.MessageData = messageData

        ' Logging happens once, here in the constructor, so building the view is what writes the
        ' log entry. Without an exception, the message is logged at the mapped severity; for
        ' example, an Attention message is logged as Info.
        If Me.MessageData.LogException Then
            If messageData.Exception IsNot Nothing Then
                LogManager.LogException(messageData.Exception)
            Else
                LogManager.LogMessage(messageData.Message, messageData.Details, Nothing, messageData.ExceptionSeverity)
            End If
        End If
    End Sub
    '
    ' MessageData
    '-------------
    Public Property MessageData As MessageData
    '
    ' OK Button
    '-----------
    Public ReadOnly Property OkButtonIsVisibile As Boolean
        Get
            ' OK shows for Ok and OkCancel, Cancel for OkCancel and YesNoCancel, Yes and No for
            ' YesNo and YesNoCancel.
            Select Case MessageData.DisplayButtons
                Case MessageButtons.Ok, MessageButtons.OkCancel
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property
    '
    ' YesButton
    '------------
    Public ReadOnly Property YesButtonIsVisibile As Boolean
        Get
            Select Case MessageData.DisplayButtons
                Case MessageButtons.YesNo, MessageButtons.YesNoCancel
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property
    '
    ' NoButton
    '----------
    Public ReadOnly Property NoButtonIsVisibile As Boolean
        Get
            Select Case MessageData.DisplayButtons
                Case MessageButtons.YesNo, MessageButtons.YesNoCancel
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property
    '
    ' CancelButton
    '--------------
    Public ReadOnly Property CancelButtonIsVisibile As Boolean
        Get
            Select Case MessageData.DisplayButtons
                Case MessageButtons.OkCancel, MessageButtons.YesNoCancel
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property
    '
    ' Default result
    '----------------
    Public ReadOnly Property OkIsDefaultResult As Boolean
        Get
            ' Exactly one of the four default flags is true, because they all compare against the
            ' single DisplayDefaultResult.
            Return MessageData.DisplayDefaultResult = MessageResult.Ok
        End Get
    End Property
    Public ReadOnly Property YesIsDefaultResult As Boolean
        Get
            Return MessageData.DisplayDefaultResult = MessageResult.Yes
        End Get
    End Property
    Public ReadOnly Property NoIsDefaultResult As Boolean
        Get
            Return MessageData.DisplayDefaultResult = MessageResult.No
        End Get
    End Property
    Public ReadOnly Property CancelIsDefaultResult As Boolean
        Get
            Return MessageData.DisplayDefaultResult = MessageResult.Cancel
        End Get
    End Property
    '
    ' IconKey
    '-----------
    Public ReadOnly Property IconKey As String
        Get
            ' Builds a resource key from the icon's enum name. For example, WarningIcon gives
            ' "MessageWarningIcon".
            Return "Message" + MessageData.DisplayIcon.ToString
        End Get
    End Property
    '
    ' SeverityBrush
    '---------------
    Public ReadOnly Property SeverityBrush As String
        Get
            ' Builds a resource key from the severity name. For example, Warning gives
            ' "WarningBrush", and SeverityColor gives "WarningBackgroundColor".
            Return MessageData.DisplaySeverity.ToString & "Brush"
        End Get
    End Property
    '
    ' SeverityColor
    '--------------
    Public ReadOnly Property SeverityColor As String
        Get
            Return MessageData.DisplaySeverity.ToString & "BackgroundColor"
        End Get
    End Property
    '
    ' CanSendException
    '-------------------
    Public ReadOnly Property CanSendException As Boolean
        Get
            ' Sending is offered only when this message allows it and the application settings
            ' allow sending exceptions.
            If MessageData.CanSendException AndAlso M4App.AppSettings.SendExceptions = True Then
                Return True
            End If
            Return False
        End Get
    End Property
    '
    ' SendExceptionTitle
    '--------------------
    Public ReadOnly Property SendExceptionTitle As String
        Get
            ' A successful send takes precedence over an earlier failure, since the sent state is
            ' checked first.
            If ExceptionSent Then
                Return Resources.GetString("VerbExceptionSent")
            ElseIf SendExceptionFailed Then
                Return Resources.GetString("VerbSendExceptionFailed")
            Else
                Return Resources.GetString("VerbSendException")
            End If
        End Get
    End Property
    '
    ' ExceptionSent
    '---------------
    Public Property ExceptionSent As Boolean
        Get
            Return _ExceptionSent
        End Get
        Set(value As Boolean)
            _ExceptionSent = value
            ' Only this property's own name is raised here; SendException raises
            ' SendExceptionTitle separately.
            RaisePropertyChanged("ExceptionSent")
        End Set
    End Property
    Private _ExceptionSent As Boolean
    '
    ' SendExceptionFailed
    '---------------------
    Public Property SendExceptionFailed As Boolean
        Get
            Return _SendExceptionFailed
        End Get
        Set(value As Boolean)
            _SendExceptionFailed = value
            RaisePropertyChanged("SendExceptionFailed")
        End Set
    End Property
    Private _SendExceptionFailed As Boolean
    '
    ' Property changed
    '------------------
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    '
    ' SendException
    '---------------
    Public Sub SendException()
        Try
            Dim SendExceptionRequest As SendExceptionRequest = New SendExceptionRequest
            ' Leaving early still passes through Finally, so the title is re-raised even when
            ' there is nothing to send.
            If MessageData.Exception Is Nothing Then
                Exit Sub
            End If
            SendExceptionRequest.Message = MessageData.Exception.Message
            SendExceptionRequest.AddressKey = Network.GetExceptionHash
            ' The full exception text is added only when settings allow it. A StandardException
            ' also supplies its own creation date, plus its technical message if settings allow
            ' that too.
            If M4App.AppSettings.SendFullMessage Then
                SendExceptionRequest.FullMessage = MessageData.Exception.ToString
            End If
            If MessageData.StandardException Is Nothing Then
                SendExceptionRequest.CreateDate = Now
            Else
                SendExceptionRequest.CreateDate = MessageData.StandardException.CreateDate
                If M4App.AppSettings.SendTechnicalMessage Then
                    SendExceptionRequest.TechnicalMessage = MessageData.StandardException.TechnicalMessage
                End If
            End If
            ' A result carrying an exception counts as a failure. Success sets ExceptionSent and
            ' also clears any earlier failure, so a retry after a failed send shows as sent.
            If M4Adapter.SendException(SendExceptionRequest).Exception Then
                SendExceptionFailed = True
            Else
                ExceptionSent = True
                SendExceptionFailed = False
            End If
        Catch ex As Exception
            ' Any error while building or sending the request is shown only through
            ' SendExceptionFailed and is not raised further.
            SendExceptionFailed = True
        Finally
            RaisePropertyChanged("SendExceptionTitle")
        End Try
    End Sub
End Class

''' <summary>
''' Holds the caller's settings for one message. Nullable members mean "not set", and the Display
''' and computed properties derive a value from other fields when they are unset.
''' </summary>
Public Class MessageData
    '
    ' Fields
    '--------
    ' Properties displayed YES/NO
    '-----------------------------
    Public Title As String
    Public Message As String
    Public Icon As MessageIcon?
    '
    ' Other
    '-------
    Public Property CanResize As Boolean
    '
    ' Properties displayed NO
    '-------------------------
    Public Severity As MessageSeverity?
    Public Buttons As MessageButtons?
    Public Property DefaultResult As MessageResult?
    '
    ' Properties displayed YES
    '--------------------------
    Public Property Details As String
    Public CanCopyInfoData As Boolean?
    Public ReadOnly Property HasMessageDetails As Boolean
        Get
            ' In Visual Basic, Nothing compares equal to "", so an unset Details counts as empty.
            If Me.Details <> "" Then
                Return True
            ElseIf Me.Exception IsNot Nothing Then
                Return True
            End If
            Return False
        End Get
    End Property
    '
    ' Properties not displayed
    '--------------------------
    Public ReadOnly Property GUID As Guid
        Get
            ' Fixed by the first read: it comes from the StandardException's GUID if one is
            ' attached, otherwise a new GUID is made. Changing Exception later does not change it.
            If _GUID = System.Guid.Empty Then
                If Me.StandardException IsNot Nothing Then
                    _GUID = Me.StandardException.GUID
                Else
                    _GUID = System.Guid.NewGuid
                End If
            End If
            Return _GUID
        End Get
    End Property
    Private _GUID As Guid
    Public ReadOnly Property Info As String
        Get
            Dim InfoLines As List(Of String) = New List(Of String)
            InfoLines.Add("Message: " & Me.Message)
            ' Some entries start with a newline, so joining with newlines leaves a blank line
            ' before those sections.
            InfoLines.Add(ControlChars.NewLine & "Message GUID: " & GUID.ToString)
            If Me.StandardException IsNot Nothing Then
                InfoLines.Add("Message Time: " & Me.StandardException.CreateDate.ToString(M4App.CurrentCulture))
            Else
                ' Without a StandardException, the time shown is when Info is read, not when the
                ' message was created.
                InfoLines.Add("Message Time: " & Now.ToString(M4App.CurrentCulture))
            End If
            If Me.Details <> "" Then
                InfoLines.Add(ControlChars.NewLine & "Details: " & ControlChars.NewLine & Me.Details)
            End If
            If Me.Exception IsNot Nothing Then
                InfoLines.Add(ControlChars.NewLine & "Exception String: " & Me.Exception.ToString)
            End If
            Return String.Join(ControlChars.NewLine, InfoLines)
        End Get
    End Property
    '
    ' Computed properites
    '---------------------
    Public ReadOnly Property DisplayTitle As String
        Get
            If Title <> "" Then
                Return Title
            Else
                Select Case DisplaySeverity
                    Case MessageSeverity.Info
                        ' An Info message with any buttons other than Ok is titled as a question.
                        If DisplayButtons = MessageButtons.Ok Then
                            Return Resources.GetString("NounInfo")
                        Else
                            Return Resources.GetString("NounQuestion")
                        End If
                    Case MessageSeverity.Attention
                        Return Resources.GetString("NounAttention")
                    Case MessageSeverity.Warning
                        Return Resources.GetString("NounWarning")
                    Case MessageSeverity.Exception
                        Return Resources.GetString("NounException")
                End Select
                ' Reached only for a severity that none of the cases above match.
                Return Resources.GetString("NounMessage")
            End If
        End Get
    End Property
    Public ReadOnly Property DisplayMessage As String
        Get
            If Message <> "" Then
                Return Message
            ElseIf Exception IsNot Nothing Then
                ' An exception with an empty message gives a fixed placeholder rather than an
                ' empty dialog text.
                If Exception.Message = "" Then
                    Return "MessageData.DisplayMessage: Exception has no message."
                End If
                Return Exception.Message
            End If
            Return "MessageData.DisplayMessage: MessageData has no message."
        End Get
    End Property
    Public ReadOnly Property DisplayIcon As MessageIcon
        Get
            If Icon.HasValue Then
                Return Icon.Value
            End If
            ' Any buttons other than Ok force the question icon, whatever the severity. For
            ' example, Warning with YesNo shows QuestionIcon.
            If DisplayButtons <> MessageButtons.Ok Then
                Return MessageIcon.QuestionIcon
            End If
            Select Case DisplaySeverity
                Case MessageSeverity.Info
                    Return MessageIcon.InfoIcon
                Case MessageSeverity.Attention
                    Return MessageIcon.AttentionIcon
                Case MessageSeverity.Warning
                    Return MessageIcon.WarningIcon
                Case MessageSeverity.Exception
                    Return MessageIcon.ExceptionIcon
                Case Else
                    Throw New Exception("MessageData.DisplayIcon: Unexpected type of DisplaySeverity: " & DisplaySeverity.ToString)
            End Select
        End Get
    End Property
    Public ReadOnly Property DisplaySeverity As MessageSeverity
        Get
            ' Resolution order: explicit Severity, then the StandardException's severity, then
            ' Exception for any other attached exception, and Info when nothing is set.
            If Severity.HasValue Then
                Return Severity.Value
            End If
            If StandardException IsNot Nothing Then
                Select Case StandardException.Severity
                    Case ExceptionSeverity.Info
                        Return MessageSeverity.Info
                    Case ExceptionSeverity.Warning
                        Return MessageSeverity.Warning
                    Case ExceptionSeverity.Exception
                        Return MessageSeverity.Exception
                    ' Severities not matched above are treated as Exception.
                    Case Else
                        Return MessageSeverity.Exception
                End Select
            End If
            If Exception IsNot Nothing Then
                Return MessageSeverity.Exception
            End If
            Return MessageSeverity.Info
        End Get
    End Property
    Public ReadOnly Property ExceptionSeverity As ExceptionSeverity
        Get
            Select Case DisplaySeverity
                ' Attention has no ExceptionSeverity of its own and is logged as Info.
                Case MessageSeverity.Info, MessageSeverity.Attention
                    Return ExceptionSeverity.Info
                Case MessageSeverity.Warning
                    Return ExceptionSeverity.Warning
                Case MessageSeverity.Exception
                    Return ExceptionSeverity.Exception
                Case Else
                    Throw New Exception("MessageData.ExceptionSeverity: Unexpected type of DisplaySeverity: " & DisplaySeverity.ToString)
            End Select
        End Get
    End Property
    Public ReadOnly Property DisplayButtons As MessageButtons
        Get
            If Buttons.HasValue Then
                Return Buttons.Value
            End If
            Return MessageButtons.Ok
        End Get
    End Property
    Public ReadOnly Property DisplayDefaultResult As MessageResult
        Get
            ' With no explicit default, Ok and OkCancel default to Ok, and YesNo and YesNoCancel
            ' default to Yes.
            If DefaultResult.HasValue Then
                Return DefaultResult.Value
            End If
            Dim Buttons As MessageButtons = DisplayButtons
            Select Case Buttons
                Case MessageButtons.Ok, MessageButtons.OkCancel
                    Return MessageResult.Ok
                Case Else
                    Return MessageResult.Yes
            End Select
        End Get
    End Property
    Public ReadOnly Property CanCopyInfo As Boolean
        Get
            ' Without details or an exception there is nothing to copy, so CanCopyInfoData cannot
            ' turn copying on.
            If HasMessageDetails = False Then
                Return False
            ElseIf CanCopyInfoData IsNot Nothing Then
                Return CanCopyInfoData.Value
            End If
            Return True
        End Get
    End Property
    '
    ' Exception properties
    '-----------------------
    Public Property Exception As Exception
        Get
            Return _Exception
        End Get
        Set(value As Exception)
            _Exception = value
            ' The exception's text fills Message only while Message is empty. A message set
            ' earlier is kept, and setting Message afterwards replaces the copied text.
            If value IsNot Nothing AndAlso Message = "" Then
                Message = value.Message
            End If
        End Set
    End Property
    Private _Exception As Exception
    Public ReadOnly Property StandardException As StandardException
        Get
            ' Nothing when no exception is set or when the exception is not a StandardException.
            Return TryCast(Exception, StandardException)
        End Get
    End Property
    Public ReadOnly Property LogException As Boolean
        Get
            ' An explicit LogExceptionData wins; otherwise only messages that carry an exception
            ' are logged.
            If LogExceptionData.HasValue Then
                Return LogExceptionData.Value
            ElseIf Exception IsNot Nothing Then
                Return True
            End If
            Return False
        End Get
    End Property
    Public LogExceptionData As Boolean?
    Public ReadOnly Property CanSendException As Boolean
        Get
            ' Without an exception, sending is never possible, even when CanSendExceptionData is
            ' True.
            If Exception Is Nothing Then
                Return False
            ElseIf CanSendExceptionData IsNot Nothing Then
                Return CanSendExceptionData.Value
            End If
            Return True
        End Get
    End Property
    Public CanSendExceptionData As Boolean?
    '
    ' Constructor
    '-------------
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Only the message is set; severity, buttons and the other values fall back to their defaults,
    ''' giving an Info dialog with an OK button.
    ''' </summary>
    Public Sub New(message As String)
        Me.Message = message
    End Sub
    Public Sub New(exception As Exception)
        ' Goes through the property setter, so Message is filled from the exception's text.
        Me.Exception = exception
    End Sub
End Class

End Namespace
