Imports GALNOTIA.ApplicationModel
Imports M4View.Common
Imports M4View.Messaging

''' <summary>
''' Tree node of the news groups. Items holds only news group views, in the order of Groups.
''' </summary>
Public Class NewsGroupsView
    Inherits AppModelNodeView

    Public Sub New(newsGroups As NewsGroups)
        MyBase.New(newsGroups)
        Me.NewsGroups = newsGroups
        ' One view is built per existing group in model order, so NewsGroupViews and Items stay
        ' parallel.
        For Each group In newsGroups.Groups
            AddNewsGroupView(group)
        Next
        _AddNewsGroupCommand = New CommandView(AddressOf OnAddNewsGroupCommand)
        _AddNewsGroupCommand.Header = "Add News Group"
    End Sub

    Public Property NewsGroups As NewsGroups

    Public Overrides ReadOnly Property Header As String
        Get
            ' The header is fixed and does not depend on the model.
            Return "News Groups"
        End Get
    End Property

    Public ReadOnly Property NewsGroupViews As New List(Of NewsGroupView)

    Private Sub AddNewsGroupView(group As NewsGroup)
        ' Each view is appended to both lists so their order keeps matching Groups.
        Dim view As New NewsGroupView(group)
        NewsGroupViews.Add(view)
        Items.Add(view)
    End Sub

    Public ReadOnly Property AddNewsGroupCommand As CommandView
    Private Sub OnAddNewsGroupCommand(parameter As Object)
        Try
            ' The model creates the group first. If that throws, no view is added and the message
            ' is shown instead.
            AddNewsGroupView(NewsGroups.AddNewNewsGroup(NewsGroups))
        Catch ex As Exception
            MessageView.Show("Exception in NewsGroupsView.OnAddNewsGroupCommand:" & vbNewLine & ex.Message, ex)
        End Try
    End Sub

End Class
