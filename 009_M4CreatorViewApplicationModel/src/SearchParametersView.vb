' Builds the "Search Parameters" tree node for an access model node, with one child view per
' search parameter field, and keeps the views and the model in step. SearchParametersView creates
' child views from the node's existing parameters and from its add command, tracking each one both
' in SearchParameterViews and in the inherited Items. SearchParameterView relays header changes,
' removes its field on delete, and repeats tree moves in the node's SearchParameters collection.
Imports GALNOTIA.ApplicationModel
Imports M4View.Common
Imports M4View.Messaging

Public Class SearchParametersView
  Inherits AppModelNodeView
#Region "Constructors"
  Public Sub New(accessModelNode As AccessModelNode)
    ' The base constructor runs before the null check, so a Nothing argument reaches MyBase.New
    ' first.
    MyBase.New(accessModelNode)
    If accessModelNode Is Nothing Then
      Throw New ArgumentNullException("accessModelNode")
    End If
    Me.AccessModelNode = accessModelNode
    AddSearchParameters(Me.AccessModelNode)

    'Command
    _AddSearchParameterCommand = New CommandView(AddressOf OnAddSearchParameterCommand)
    _AddSearchParameterCommand.Header = "Add Search Parameter"
  End Sub
#End Region
#Region "Properties"
  Public Overrides ReadOnly Property Header As String
    Get
      Return "Search Parameters"
    End Get
  End Property
  Public Property AccessModelNode As AccessModelNode
#End Region
#Region "Search Parameters"
  Private _SearchParameterViews As List(Of SearchParameterView)
  Public ReadOnly Property SearchParameterViews As List(Of SearchParameterView)
    Get
      If _SearchParameterViews Is Nothing Then
        _SearchParameterViews = New List(Of SearchParameterView)
      End If
      Return _SearchParameterViews
    End Get
  End Property
#End Region
#Region "Add Search Parameter Command"
  Private _AddSearchParameterCommand As CommandView
  Public ReadOnly Property AddSearchParameterCommand As CommandView
    Get
      Return Me._AddSearchParameterCommand
    End Get
  End Property
  Private Sub OnAddSearchParameterCommand(parameter As Object)
    Try
      ' Wraps the field returned by the node's AddSearchParameter in a new child view.
      Me.AddSearchParameter(Me.AccessModelNode.AddSearchParameter)
    Catch ex As Exception
      MessageView.Show("Exception in SearchParametersView.OnAddSearchParameterCommand:" & vbCrLf & ex.Message, ex)
    End Try
  End Sub
#End Region
#Region "Search Parameters"
  Private Sub AddSearchParameters(accessModelNode As AccessModelNode)
    For Each searchParameterField As SearchParameterField In accessModelNode.SearchParameters
      AddSearchParameter(searchParameterField)
    Next
  End Sub
  Public Sub AddSearchParameter(searchParameter As SearchParameterField)
    Dim view As SearchParameterView
    view = New SearchParameterView(searchParameter)
    Me.SearchParameterViews.Add(view)
    ' The view is added to both lists; SearchParameterView.Delete removes it from
    ' SearchParameterViews and the model.
    Me.Items.Add(view)
  End Sub
#End Region
End Class

Public Class SearchParameterView
  Inherits AppModelNodeView
#Region "Constructors"
  Public Sub New(parameterField As SearchParameterField)
    MyBase.New(parameterField)
    Me.ImageKey = "SearchColumnIcon"
    ' Marking the item movable lets AppModelControlView enable Move Up and Move Down for it.
    Me._CanMove = True
    Me._SearchParameter = parameterField
  End Sub
#End Region
#Region "Search Parameter"
  Private WithEvents _SearchParameter As SearchParameterField

  Public ReadOnly Property SearchParameterField As SearchParameterField
    Get
      Return Me._SearchParameter
    End Get
  End Property
  Private Sub OnSearchParameterPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) _
 Handles _SearchParameter.PropertyChanged
    ' Only CreatorHeader is relayed, as Header, because Header reads that property.
    Select Case e.PropertyName
      Case "CreatorHeader"
        RaisePropertyChanged("Header")
    End Select
  End Sub

  Public Overrides ReadOnly Property Header As String
    Get
      Return Me.SearchParameterField.CreatorHeader
    End Get
  End Property

  Public Overrides Sub Delete()
    Dim accessModelNodeView As SearchParametersView
    ' Assumes the parent node is a SearchParametersView; any other parent makes this conversion
    ' fail.
    accessModelNodeView = Me.Node
    accessModelNodeView.AccessModelNode.SearchParameters.Remove(Me.SearchParameterField)
    accessModelNodeView.SearchParameterViews.Remove(Me)
    Me.DeleteItem()
  End Sub
#End Region
#Region "Move search parameter"
  ''' <summary>
  ''' Applies the same indexes to the model collection, which relies on the view order matching the
  ''' SearchParameters order. If the parent item is not an AccessModelNode, nothing changes.
  ''' </summary>
  Public Overrides Sub OnMoved(oldIndex As Integer, newIndex As Integer)
    If TypeOf Me.SearchParameterField.ParentItem Is AccessModelNode Then
      CType(Me.SearchParameterField.ParentItem, AccessModelNode).SearchParameters.Move(oldIndex, newIndex)
    End If
  End Sub
#End Region
End Class
