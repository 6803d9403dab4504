' Implements an access node that owns a tree of child access root nodes and keeps the data-level
' parent links in step with that tree. Adding a node to or removing one from ChildRootNodes raises
' CollectionChanged, and the handler sets or clears each child's ParentNode; assigning a whole
' collection sets the parent of each item directly. A change of ParentIsChildNode, or a parent
' change reported through OnParentNodeChanged, goes through ApplyParentNodeChange. That method
' removes the data link at the old parent and adds it at the new one, and the flag decides which
' data node acts as parent. Remove works bottom-up, removing descendants before the node itself.
Imports System.Runtime.Serialization

Namespace ApplicationModel
  <DataContract>
  Public Class AccessRootNode
    Inherits AccessNode

    Public Sub New(ByVal accessModel As AccessModel, ByVal dataRootNode As DataRootNode)
      MyBase.New(accessModel, dataRootNode)
      ' Both constructors mark root nodes as not mandatory, whichever parent they get.
      Me.IsMandatory = False
    End Sub
    Public Sub New(ByVal parentNode As AccessNode, ByVal dataRootNode As DataRootNode)
      MyBase.New(parentNode, dataRootNode)
      Me.IsMandatory = False
    End Sub

    ''' <summary>
    ''' WithEvents wires OnChildRootNodesCollectionChanged to whichever collection the field
    ''' currently holds, so reassigning the field moves the handler to the new collection.
    ''' </summary>
    Private WithEvents _ChildRootNodes As AccessRootNodes

    <DataMember()>
    <System.ComponentModel.Browsable(False)>
    Public Property ChildRootNodes() As AccessRootNodes
      Get
        ' Created on first read, so the getter never returns Nothing, including after
        ' deserialization where no constructor has filled the field.
        If _ChildRootNodes Is Nothing Then
          _ChildRootNodes = New AccessRootNodes()
        End If
        Return _ChildRootNodes
      End Get
      Set(ByVal value As AccessRootNodes)
        If value Is Nothing Then Throw New ArgumentNullException("value")
        _ChildRootNodes = value
        ' Assigning a filled collection raises no CollectionChanged for the items already in it,
        ' so each one gets this node as parent here.
        For Each childRootNode As AccessRootNode In _ChildRootNodes
          childRootNode.SetParentNode(Me)
        Next
      End Set
    End Property

    Public Sub SetParentNode(ByVal parentNode As AccessRootNode)
      Me.ParentNode = parentNode
    End Sub
    Public Sub RemoveParentNode()
      Dim removeFieldList As New List(Of AccessField)
      ' Does nothing without a parent; the parent must still be set during the field scan because
      ' the comparison uses its DataNode, so it is cleared last.
      If Not (Me.ParentNode Is Nothing) Then
        ' Need to remove dataparent fields.
        For Each accessField As AccessField In Me.Fields
          If accessField.DataField.ParentNode Is Me.ParentNode.DataNode Then
            ' This is a data parent so remove it.
            removeFieldList.Add(accessField)
          End If
        Next
        ' Matching fields are gathered first and removed afterwards, because removing from Fields
        ' while enumerating it would end the loop with an exception.
        For Each removeAccessField As AccessField In removeFieldList
          Me.Fields.Remove(removeAccessField)
        Next
        Me.ParentNode = Nothing
      End If
    End Sub

    Private Sub OnChildRootNodesCollectionChanged(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs) Handles _ChildRootNodes.CollectionChanged
      ' Old items are processed before new ones, so a Replace detaches the outgoing node,
      ' including its parent-derived fields, before the incoming node is attached.
      If Not (e.OldItems Is Nothing) Then
        ' Remove ParentNode from old children.
        For Each accessRootNode As AccessRootNode In e.OldItems
          accessRootNode.RemoveParentNode()
        Next
      End If
      If Not (e.NewItems Is Nothing) Then
        ' Set ParentNode of new children.
        For Each accessRootNode As AccessRootNode In e.NewItems
          accessRootNode.SetParentNode(Me)
        Next
      End If

      Me.RaisePropertyChanged("ChildRootNodes")
    End Sub

    Public Function AddNewRootNode(ByVal dataRootNode As DataRootNode) As AccessRootNode
      If dataRootNode Is Nothing Then Throw New System.ArgumentNullException("dataRootNode")
      ' The title defaults to the data root node's Title.
      Return Me.AddNewRootNode(dataRootNode, dataRootNode.Title)
    End Function
    Public Function AddNewRootNode(ByVal dataRootNode As DataRootNode, ByVal title As String) As AccessRootNode
      ' The constructor already sets this node as parent; adding the child to ChildRootNodes sets
      ' it once more through the collection handler.
      Dim childNode As New AccessRootNode(Me, dataRootNode)
      childNode.Title = title
      Me.ChildRootNodes.Add(childNode)
      Return childNode
    End Function

    Public Sub Remove()
      ' ToList takes a snapshot, because each child's Remove takes it out of this same collection
      ' during the loop.
      For Each childRootNode As AccessRootNode In Me.ChildRootNodes.ToList
        childRootNode.Remove()
      Next
      ' Removing this node from the parent's collection fires the parent's handler, which calls
      ' RemoveParentNode on this node and drops its parent-derived fields.
      If TypeOf (Me.ParentNode) Is AccessRootNode Then
        DirectCast(Me.ParentNode, AccessRootNode).ChildRootNodes.Remove(Me)
      End If
    End Sub

    Private _DeleteIfParentIsDeleting As Boolean
    <DataMember(EmitDefaultValue:=False)>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.Category("AccessRootNode")>
    <System.ComponentModel.Description("Set to true to delete this node if parent node is being deleted. Only applies if ParentIsChildNode.")>
    Public Property DeleteIfParentIsDeleting() As Boolean
      Get
        Return _DeleteIfParentIsDeleting
      End Get
      Set(ByVal value As Boolean)
        _DeleteIfParentIsDeleting = value
      End Set
    End Property

    Private _ParentIsChildNode As Boolean
    <DataMember(EmitDefaultValue:=False)>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.Category("AccessRootNode")>
    <System.ComponentModel.Description("Set to true if access parent node is child node on DataModel level.
        Example: You have a table with client data and multiple contracts for each client. So on DataModel level clients are in the parent table and contracts are in the child table.
        Now you want to give access to contracts as an access parent table. For each contract you want to show the corresponding client data, so you define clients as child node of contracts.
        In this case you need to set ParentIsChildNode to true for the clients AccessRootNode.")>
    Public Overridable Property ParentIsChildNode() As Boolean
      Get
        Return _ParentIsChildNode
      End Get
      Set(ByVal value As Boolean)
        ' Only a real change does anything: the parent stays the same and the link is moved from
        ' the old direction to the new one. Example: false to true under parent P first calls
        ' dataNode.TryRemoveParentNode(P.DataNode), then P.DataNode.TryAddParentNode(dataNode).
        If _ParentIsChildNode <> value Then
          _ParentIsChildNode = value
          ApplyParentNodeChange(Me.ParentNode, Not Me.ParentIsChildNode, Me.ParentNode, Me.ParentIsChildNode)
        End If
      End Set
    End Property

    ''' <summary>
    ''' Checks only the direct children, not deeper levels.
    ''' </summary>
    Public Function HasParentIsChildNodeChildren() As Boolean
      For Each childNode As AccessRootNode In Me.ChildRootNodes
        If childNode.ParentIsChildNode Then Return True
      Next
      Return False
    End Function

    ' Called when ParentNode is changed by an undoredo operation.
    Protected Overrides Sub OnParentNodeChanged(ByVal oldParentNode As AccessNode, ByVal newParentNode As AccessNode)
      ' Here the flag stays the same and only the parent changes.
      ApplyParentNodeChange(oldParentNode, Me.ParentIsChildNode, newParentNode, Me.ParentIsChildNode)
    End Sub
    Private Sub ApplyParentNodeChange(ByVal oldParentNode As AccessNode, ByVal oldParentIsChildNode As Boolean, ByVal newParentNode As AccessNode, ByVal newParentIsChildNode As Boolean)
      ' Acts only when this node, the old parent (if any) and the new parent (if any) all wrap
      ' DataRootNode; otherwise no data link is touched.
      If TypeOf (Me.DataNode) Is DataRootNode Then
        If oldParentNode Is Nothing OrElse TypeOf (oldParentNode.DataNode) Is DataRootNode Then
          If newParentNode Is Nothing OrElse TypeOf (newParentNode.DataNode) Is DataRootNode Then
            ' Storing Me.DataNode in variable dataNode, because I got a weird error when changing options SearchType on a ReportTemplateRootNode parent node in wizard tab "Report Setup".
            Dim dataNode As DataRootNode = Me.DataNode
            ' Remove from old parent node.
            If Not (oldParentNode Is Nothing) Then
              Dim oldParentDataNode As DataRootNode = oldParentNode.DataNode
              ' With the flag set, the roles flip at data level: this node's data node is removed
              ' as parent of the access parent's data node. Without it, the access parent's data
              ' node is removed as parent of this node's data node.
              If oldParentIsChildNode Then
                oldParentDataNode.TryRemoveParentNode(dataNode, Me)
              Else
                dataNode.TryRemoveParentNode(oldParentDataNode, Me)
              End If
            End If
            ' Add to new parent node.
            If Not (newParentNode Is Nothing) Then
              Dim newParentDataNode As DataRootNode = newParentNode.DataNode
              ' Adding follows the same rule as removing above, using the new flag value.
              If newParentIsChildNode Then
                newParentDataNode.TryAddParentNode(dataNode, Me)
              Else
                dataNode.TryAddParentNode(newParentDataNode, Me)
              End If

            End If
          End If
        End If
      End If
    End Sub
  End Class
End Namespace
