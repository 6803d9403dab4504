' Wraps a model object in a small view that exposes a Header string for display and keeps it
' current. Each class holds its model object in a WithEvents field that the constructor sets. Its
' Handles method receives the object's PropertyChanged and re-raises PropertyChanged for Header
' whenever a property that feeds the header changes, so a binding reads Header again.
Imports GALNOTIA.ApplicationModel
Imports M4View.Common
Imports M4View.Messaging
Imports System.ComponentModel
Imports M4View.Client

#Region "Add Node Editor(s) here"
Public Class AccessModelNodeEditorView
    Implements INotifyPropertyChanged

#Region "INotifyPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Overridable Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

    Private WithEvents _EmployComponent As EmployComponent
    Public ReadOnly Property EmployComponent As EmployComponent
        Get
            Return _EmployComponent
        End Get
    End Property

    Public Sub New(employComponent As EmployComponent)
        _EmployComponent = employComponent
    End Sub

    Private Sub OnEmployComponentPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles _EmployComponent.PropertyChanged
        ' A replaced node and a changed title on the current node both alter Header, so either
        ' name triggers a Header notification; other property names are ignored.
        Select Case e.PropertyName
            Case "AccessModelNode", "AccessModelNode.Title"
                RaisePropertyChanged("Header")
        End Select
    End Sub

    Public ReadOnly Property Header As String
        Get
            Dim result As String
            ' Falls back step by step: no node gives "[none]", then the node's own title, then its
            ' data node's title, then the data node's table name. For example, an empty node title
            ' and a data node titled Orders give Orders. A Nothing title compares equal to "" in
            ' Visual Basic, so it falls through too. The later steps cast the node to AccessNode,
            ' so they require that type.
            If EmployComponent.AccessModelNode Is Nothing Then
                result = "[none]"
            ElseIf Not EmployComponent.AccessModelNode.Title = "" Then
                result = EmployComponent.AccessModelNode.Title
            ElseIf Not CType(EmployComponent.AccessModelNode, AccessNode).DataNode.Title = "" Then
                result = CType(EmployComponent.AccessModelNode, AccessNode).DataNode.Title
            Else
                result = CType(EmployComponent.AccessModelNode, AccessNode).DataNode.TableName
            End If
            Return result
        End Get
    End Property

End Class

Public Class ValueFieldEditorView
    Implements INotifyPropertyChanged

#Region "INotifyPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Overridable Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

    Private WithEvents _SelectionList As SelectionList
    Public ReadOnly Property SelectionList As SelectionList
        Get
            Return _SelectionList
        End Get
    End Property

    Public Sub New(selectionList As SelectionList)
        _SelectionList = selectionList
    End Sub

    Private Sub OnSelectionListPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles _SelectionList.PropertyChanged
        Select Case e.PropertyName
            Case "ValueField", "ValueField.Header"
                RaisePropertyChanged("Header")
        End Select
    End Sub

    Public ReadOnly Property Header As String
        Get
            Dim result As String
            ' Shows "[none]" until a value field is set; bindings re-read it on the Header
            ' notifications raised by OnSelectionListPropertyChanged.
            If SelectionList.ValueField Is Nothing Then
                result = "[none]"
            Else
                result = SelectionList.ValueField.Header
            End If
            Return result
        End Get
    End Property
End Class

#End Region
