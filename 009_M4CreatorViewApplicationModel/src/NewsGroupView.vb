' Shows one news group as a movable tree item with the news icon; moving it reorders the
' application model's group collection, and deleting it updates both the model and the parent
' view.
Imports GALNOTIA.ApplicationModel
Imports System.Xaml
Imports System.ComponentModel
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes

#Region "NewsGroupView"
Public Class NewsGroupView
    Inherits AppModelItemView

    Public Sub New(ByVal newsGroupItem As NewsGroup)
        MyBase.New(newsGroupItem)
        Me.NewsGroup = newsGroupItem
        Me.ImageKey = "NewsIcon"
        Me._CanMove = True
    End Sub

    Public Overrides Sub OnMoved(ByVal oldIndex As Integer, ByVal newIndex As Integer)
        Me.NewsGroup.AppModel.NewsGroups.Groups.Move(oldIndex, newIndex)
    End Sub

    Public Overrides Sub Delete()
        ' The parent node must be a NewsGroupsView, otherwise this cast throws.
        With CType(Node, NewsGroupsView)
            .NewsGroups.Groups.Remove(Me.NewsGroup)
            .NewsGroupViews.Remove(Me)
        End With
        DeleteItem()
    End Sub

    <Category("NewsGroupView"), Browsable(True), ExpandableObject()>
    Public Property NewsGroup As NewsGroup
End Class
#End Region
