' Tree node view that owns a lazily created observable list of child views and keeps each child's
' parent link in step with that list. Adding a child sets its Node to this node. Once this node
' resolves an AppModelView, the child and every descendant found by GetAllChildItems also get
' OnAppModelViewLoaded. Removing a child clears its Node only if it still points here. Move
' actions are ignored, so reordering changes neither the links nor the load notifications.
Imports GALNOTIA.ApplicationModel
Imports System.Collections.Generic
Imports System.Collections.ObjectModel

Public Class AppModelNodeView
    Inherits AppModelItemView

    Public Sub New(appModelItem As AppModelItem)
        MyBase.New(appModelItem)
    End Sub

#Region "Children"

    ''' <summary> Child items. </summary>
    Private WithEvents _Items As ObservableCollection(Of AppModelItemView)

    ''' <summary>
    ''' Collection of child tree nodes or leaf nodes.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Public Overrides ReadOnly Property Items As ObservableCollection(Of AppModelItemView)
        Get
            ' The list is created on first access. The CollectionChanged handler is hooked when
            ' this WithEvents field is assigned, so it is in place before the first child is
            ' added.
            If _Items Is Nothing Then
                _Items = New ObservableCollection(Of AppModelItemView)
            End If
            Return _Items
        End Get
    End Property

    ''' <summary>
    ''' If this is a parent node, add all child items be child nodes or leaf nodes.
    ''' </summary>
    Public Function GetAllChildItems() As List(Of AppModelItemView)
        Dim childItems As New List(Of AppModelItemView)()
        ' The walk is depth-first and pre-order: a node is listed before its own children. For
        ' example, a root with children A (holding A1) and B gives A, A1, B.
        AddChildItems(childItems, Me)
        Return childItems
    End Function

    ''' <summary>
    ''' Recursively build list of child items.
    ''' </summary>
    Protected Sub AddChildItems(ByRef childItems As List(Of AppModelItemView), nodeView As AppModelNodeView)
        If nodeView Is Nothing Then Throw New ArgumentNullException("nodeView")
        If childItems Is Nothing Then Throw New ArgumentNullException("childItems")

        For Each item In nodeView.Items
            childItems.Add(item)
            Dim node As AppModelNodeView = TryCast(item, AppModelNodeView)
            If node IsNot Nothing Then node.AddChildItems(childItems, node)
        Next
    End Sub
    
#End Region ' Children

    ''' <summary>
    ''' Event from collection of child nodes.
    ''' </summary>
    Private Sub OnItemsCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _Items.CollectionChanged
        ' Move only reorders existing members, so parent links and load notifications are left as
        ' they are.
        If e.Action <> System.Collections.Specialized.NotifyCollectionChangedAction.Move Then

            If e.OldItems IsNot Nothing Then
                For Each AppModelItemView As AppModelItemView In e.OldItems
                    ' The identity check leaves alone a link that already points to a different
                    ' node.
                    If AppModelItemView.Node Is Me Then AppModelItemView.Node = Nothing
                Next
            End If

            If e.NewItems IsNot Nothing Then
                For Each AppModelItemView As AppModelItemView In e.NewItems
                    AppModelItemView.Node = Me
                    ' Load notifications go out only when this node already resolves an
                    ' AppModelView. Otherwise the children are only linked.
                    If Me.AppModelView IsNot Nothing Then
                        AppModelItemView.OnAppModelViewLoaded()
                        Dim node As AppModelNodeView = TryCast(AppModelItemView, AppModelNodeView)
                        If node IsNot Nothing Then
                            ' Descendants of an added subtree are notified as well, since they may
                            ' have been attached while the subtree had no view.
                            For Each item In node.GetAllChildItems
                                item.OnAppModelViewLoaded()
                            Next
                        End If
                    End If
                Next
            End If

        End If
    End Sub

End Class
