' Wraps a data root node for the view tree and carries moves and deletion over into the owning
' data model.
Imports GALNOTIA.ApplicationModel
Imports System.ComponentModel

Public Class DataRootNodeView
    Inherits DataNodeView
    <Browsable(False)>
    Public Property DataRootNode As DataRootNode
    Public Sub New(dataRootNode As DataRootNode)
        MyBase.New(dataRootNode)
        Me.DataRootNode = dataRootNode
        _CanMove = True
    End Sub
    ''' <summary>
    ''' Applies the same indices to the model's list, so view order and model order must stay
    ''' aligned.
    ''' </summary>
    Public Overloads Overrides Sub OnMoved(oldIndex As Integer, newIndex As Integer)
        Me.DataRootNode.DataModel.DataRootNodes.Move(oldIndex, newIndex)
    End Sub

    Public Overrides Sub Delete()
        DeleteAttachedAccessNodes()
        DeleteAttachedSelectionLists()
        ' Node is taken to be a DataModelView; any other type makes CType throw.
        Dim modelView = CType(Me.Node, DataModelView)
        modelView.DataModel.DataRootNodes.Remove(Me.DataRootNode)
        modelView.DataRootNodeViews.Remove(Me)
        DeleteItem()
    End Sub

End Class
