' Shows one field of a selection list as a movable tree item with the choose icon, taking its
' header text from the field itself. Moves reorder the owning list's Fields, and deletes remove
' the field from both the parent SelectionListView's model list and its view list before
' DeleteItem.
Imports GALNOTIA.ApplicationModel
Imports System.Xaml
Imports System.ComponentModel
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes

#Region "SelectionFieldView"
Public Class SelectionFieldView
    Inherits AppModelItemView

    Public Sub New(ByVal selectionFieldItem As SelectionField)
        MyBase.New(selectionFieldItem)
        Me.SelectionField = selectionFieldItem
        Me.ImageKey = "ChooseIcon"
        Me._CanMove = True
    End Sub

    Protected Overrides Sub OnItemPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e Is Nothing Then Throw New ArgumentNullException(NameOf(e))
        ' Only Header changes are forwarded; any other property name raises nothing here.
        Select Case e.PropertyName
            Case "Header"
                RaisePropertyChanged("Header")
        End Select
    End Sub

    Public Overrides ReadOnly Property Header As String
        Get
            Return Me.SelectionField.Header
        End Get
    End Property

    Public Overrides Sub OnMoved(ByVal oldIndex As Integer, ByVal newIndex As Integer)
        ' The indices are positions within the owning selection list's Fields.
        Me.SelectionField.SelectionList.Fields.Move(oldIndex, newIndex)
    End Sub


    Public Overrides Sub Delete()
        With CType(Node, SelectionListView)
            .SelectionList.Fields.Remove(Me.SelectionField)
            .SelectionFieldViews.Remove(Me)
        End With
        DeleteItem()
    End Sub

    Public Property SelectionField As SelectionField
End Class
#End Region
