''' <summary>
''' Provides an Exception with a Header for display.
''' </summary>
Public Class ExceptionView

  Public Sub New(exception As Exception)
    _Exception = exception
  End Sub

  ''' <summary>
  ''' The Exception to display.
  ''' </summary>
  Private _Exception As Exception
  Public ReadOnly Property Exception As Exception
    Get
      Return _Exception
    End Get
  End Property

  ''' <summary>
  ''' Reads the exception's Message on every call, so the constructor argument must not be
  ''' Nothing.
  ''' </summary>
  Public ReadOnly Property Header As String
    Get
      Return Exception.Message
    End Get
  End Property

End Class
