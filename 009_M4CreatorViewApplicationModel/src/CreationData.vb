''' <summary>
''' Collects the outcome of a creation step. The action starts as None, and SetAction only takes
''' effect while it is still None. Messages is a list created on first access, and Message joins its
''' entries with CR-LF line breaks.
''' </summary>
Public Class CreationData

    Public Sub New()
        _Action = CreationAction.None
    End Sub

    Public Sub SetAction(action As CreationAction)
        If Me.Action = CreationAction.None Then _Action = action
    End Sub

    Private _Action As CreationAction

    Public ReadOnly Property Action As CreationAction
        Get
            Return _Action
        End Get
    End Property

    Private _Messages As List(Of String)

    Public ReadOnly Property Messages As List(Of String)
        Get
            If _Messages Is Nothing Then _Messages = New List(Of String)
            Return _Messages
        End Get
    End Property

    Public ReadOnly Property Message As String
        Get
            Return String.Join(vbCrLf, Messages)
        End Get
    End Property

End Class
