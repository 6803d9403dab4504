' Static entry point for messages in two forms: each Show overload builds a MessageData from the
' given title, message, buttons, severity or exception, passes it to a window and returns that
' window's MessageResult, while each GetControl overload builds the same data and loads it into an
' embeddable control. The concrete types are not fixed here: callers must first assign
' ImplementationTypeWindow and ImplementationTypeControl, and every call creates a fresh instance
' of that type through Activator.CreateInstance. Any MessageData property an overload does not set
' keeps the value MessageData starts with.
Imports M4View.Common

Namespace Messaging

    Public Class MessageView

        ' Message Window
        Public Shared Function Show(ByVal message As String) As MessageResult
            ' Only Message is set here; title, buttons and severity stay as MessageData
            ' initializes them.
            Dim messageData As New MessageData With {
                .Message = message
            }
            ' A new window object is created for this single call and its result is returned
            ' directly.
            Return WindowInstance.Show(messageData)
        End Function

        Public Shared Function Show(ByVal message As String, ByVal buttons As MessageButtons) As MessageResult
            Dim messageData As New MessageData With {
                .Message = message,
                .Buttons = buttons
            }
            Return WindowInstance.Show(messageData)
        End Function

        Public Shared Function Show(ByVal message As String, ByVal severity As MessageSeverity) As MessageResult
            Dim messageData As New MessageData With {
                .Message = message,
                .Severity = severity
            }
            Return WindowInstance.Show(messageData)
        End Function

        Public Shared Function Show(ByVal message As String, ByVal buttons As MessageButtons, ByVal severity As MessageSeverity) As MessageResult
            Dim messageData As New MessageData With {
                .Message = message,
                .Buttons = buttons,
                .Severity = severity
            }
            Return WindowInstance.Show(messageData)
        End Function

        Public Shared Function Show(ByVal title As String, ByVal message As String) As MessageResult
            Dim messageData As New MessageData With {
                .Title = title,
                .Message = message
            }
            Return WindowInstance.Show(messageData)
        End Function

        Public Shared Function Show(ByVal title As String, ByVal message As String, ByVal buttons As MessageButtons) As MessageResult
            Dim messageData As New MessageData With {
                .Title = title,
                .Message = message,
                .Buttons = buttons
            }
            Return WindowInstance.Show(messageData)
        End Function

        Public Shared Function Show(ByVal title As String, ByVal message As String, ByVal severity As MessageSeverity) As MessageResult
            Dim messageData As New MessageData With {
                .Title = title,
                .Message = message,
                .Severity = severity
            }
            Return WindowInstance.Show(messageData)
        End Function

        Public Shared Function Show(ByVal title As String, ByVal message As String, ByVal buttons As MessageButtons, ByVal severity As MessageSeverity) As MessageResult
            Dim messageData As New MessageData With {
                .Title = title,
                .Message = message,
                .Buttons = buttons,
                .Severity = severity
            }
            Return WindowInstance.Show(messageData)
        End Function

        ''' <summary>
        ''' The caller's MessageData is passed through as is, for combinations no other overload
        ''' exposes.
        ''' </summary>
        Public Shared Function Show(ByVal messageData As MessageData) As MessageResult
            Return WindowInstance.Show(messageData)
        End Function

        Public Shared Function Show(ByVal exception As Exception) As MessageResult
            ' Turning the exception into message content is left to the MessageData(Exception)
            ' constructor; nothing else is set.
            Return WindowInstance.Show(New MessageData(exception))
        End Function

        Public Shared Function Show(ByVal exception As Exception, ByVal logException As Boolean, ByVal canSendException As Boolean) As MessageResult
            ' Sets the exception and its logging and sending flags but no message text, unlike the
            ' overloads that take a string.
            Dim messageData As New MessageData With {
                .Exception = exception,
                .LogExceptionData = logException,
                .CanSendExceptionData = canSendException
            }
            Return WindowInstance.Show(messageData)
        End Function

        Public Shared Function Show(ByVal message As String, ByVal exception As Exception) As MessageResult
            Dim messageData As New MessageData With {
                .Exception = exception,
                .Message = message
            }
            Return WindowInstance.Show(messageData)
        End Function

        Public Shared Function Show(ByVal message As String, ByVal exception As Exception, ByVal logException As Boolean, ByVal canSendException As Boolean) As MessageResult
            Dim messageData As New MessageData With {
                .Exception = exception,
                .Message = message,
                .LogExceptionData = logException,
                .CanSendExceptionData = canSendException
            }
            Return WindowInstance.Show(messageData)
        End Function

        ''' <summary>
        ''' Must be assigned before any Show call: a Nothing type makes Activator.CreateInstance
        ''' throw ArgumentNullException, and the type needs a public parameterless constructor and
        ''' must implement IMessageWindow.
        ''' </summary>
        Public Shared Property ImplementationTypeWindow As Type

        ''' <summary>
        ''' The Object from Activator is converted implicitly to IMessageWindow, so a type that does
        ''' not implement it fails with InvalidCastException at this return.
        ''' </summary>
        Private Shared Function WindowInstance() As IMessageWindow
            Return Activator.CreateInstance(ImplementationTypeWindow)
        End Function

        ' Message Control
        Public Shared Function GetControl(ByVal message As String) As IMessageControl
            ' Each GetControl overload first obtains a fresh control, then hands it the built data
            ' through SetMessageData, so the control is returned already loaded.
            Dim iMessageControl As IMessageControl = GetControl()
            ' The text goes through the MessageData(String) constructor; severity and buttons keep
            ' their initial values.
            iMessageControl.SetMessageData(New MessageData(message))
            Return iMessageControl
        End Function

        ''' <summary>
        ''' severity becomes MessageData.Severity.
        ''' </summary>
        Public Shared Function GetControl(ByVal message As String, ByVal severity As MessageSeverity) As IMessageControl
            Dim iMessageControl As IMessageControl = GetControl()
            Dim messageData As New MessageData With {
                .Message = message,
                .Severity = severity
            }
            iMessageControl.SetMessageData(messageData)
            Return iMessageControl
        End Function

        Public Shared Function GetControl(ByVal messageData As MessageData) As IMessageControl
            Dim iMessageControl As IMessageControl = GetControl()
            iMessageControl.SetMessageData(messageData)
            Return iMessageControl
        End Function

        Public Shared Function GetControl(ByVal exception As Exception) As IMessageControl
            Dim iMessageControl As IMessageControl = GetControl()
            ' As with Show(Exception), the MessageData(Exception) constructor derives the content
            ' from the exception.
            iMessageControl.SetMessageData(New MessageData(exception))
            Return iMessageControl
        End Function

        Public Shared Function GetControl(ByVal exception As Exception, ByVal logException As Boolean, ByVal canSendException As Boolean) As IMessageControl
            Dim iMessageControl As IMessageControl = GetControl()
            Dim messageData As New MessageData With {
                .Exception = exception,
                .LogExceptionData = logException,
                .CanSendExceptionData = canSendException
            }
            iMessageControl.SetMessageData(messageData)
            Return iMessageControl
        End Function

        Public Shared Function GetControl(ByVal message As String, ByVal exception As Exception) As IMessageControl
            Dim iMessageControl As IMessageControl = GetControl()
            Dim messageData As New MessageData With {
                .Exception = exception,
                .Message = message
            }
            iMessageControl.SetMessageData(messageData)
            Return iMessageControl
        End Function

        Public Shared Function GetControl(ByVal exception As Exception, ByVal message As String, ByVal logException As Boolean, ByVal canSendException As Boolean) As IMessageControl
            ' This overload takes the exception before the message, the reverse of the matching
            ' Show overload, though it fills the same four properties.
            Dim iMessageControl As IMessageControl = GetControl()
            Dim messageData As New MessageData With {
                .Exception = exception,
                .Message = message,
                .LogExceptionData = logException,
                .CanSendExceptionData = canSendException
            }
            iMessageControl.SetMessageData(messageData)
            Return iMessageControl
        End Function

        ''' <summary>
        ''' Counterpart of ImplementationTypeWindow for controls; it must be set to a type with a
        ''' public parameterless constructor that implements IMessageControl before any GetControl
        ''' call.
        ''' </summary>
        Public Shared Property ImplementationTypeControl As Type

        ''' <summary>
        ''' Returns a fresh control with no MessageData set; every other GetControl overload starts
        ''' from this one.
        ''' </summary>
        Public Shared Function GetControl() As IMessageControl
            Return ControlInstance()
        End Function

        Private Shared Function ControlInstance() As IMessageControl
            ' As in WindowInstance, the created Object is converted implicitly, so a Nothing type
            ' or one not implementing IMessageControl throws here.
            Return Activator.CreateInstance(ImplementationTypeControl)
        End Function
    End Class
End Namespace
