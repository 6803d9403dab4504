' Shows one role as a movable tree item with the role icon, mirroring tree moves into the
' application model's role list and removing the role from that list on delete.
Imports GALNOTIA.ApplicationModel
Imports System.Xaml
Imports System.ComponentModel
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes

#Region "RoleView"
Public Class RoleView
    Inherits AppModelItemView

    Public Sub New(ByVal roleItem As Role)
        MyBase.New(roleItem)
        Me.Role = roleItem
        Me.ImageKey = "RoleIcon"
        Me._CanMove = True
    End Sub

    Public Overrides Sub OnMoved(ByVal oldIndex As Integer, ByVal newIndex As Integer)
        Me.Role.AppModel.Roles.Move(oldIndex, newIndex)
    End Sub

    Protected Overrides Sub OnItemPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        MyBase.OnItemPropertyChanged(sender, e)
        If e Is Nothing Then Throw New ArgumentNullException(NameOf(e))
        ' A change to the role's Key is raised again as a Header change, so anything bound to
        ' Header reads it afresh.
        Select Case e.PropertyName
            Case "Key"
                RaisePropertyChanged(NameOf(Header))
        End Select
    End Sub

    Public Overrides Sub Delete()
        ' The role is removed through the item's own application model rather than through the
        ' parent view.
        With AppModelItem.AppModel
            .Roles.Remove(Me.Role)
        End With
        DeleteItem()
    End Sub

    <Category("RoleView"), Browsable(True), ExpandableObject()>
    Public Property Role As Role
End Class
#End Region
