' Small view models for editing a selection-list field. PermissionRoleView pairs a role with a
' check flag. SelectionListEditorView wraps an ISelectionListField and exposes a display Header.
' It listens to the field's PropertyChanged events and raises a Header change when the field
' reports its SelectionList or that list's title as changed, so bindings to Header refresh.
Imports GALNOTIA.ApplicationModel
Imports System.ComponentModel

Public Class PermissionRoleView
    Public Property Role As Role
    Public Property IsChecked As Boolean
End Class

Public Class SelectionListEditorView
    Implements INotifyPropertyChanged

    ''' <summary> Handles property change events. </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary> Raises a change notification indicating that a particular property has changed. </summary>
    Protected Overridable Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private WithEvents _SelectionListField As ISelectionListField

    Public ReadOnly Property SelectionListField As ISelectionListField
        Get
            Return _SelectionListField
        End Get
    End Property

    Public Sub New(accessField As ISelectionListField)
        _SelectionListField = accessField
    End Sub

    Private Sub OnAccessFieldPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _SelectionListField.PropertyChanged
        Select Case e.PropertyName
            ' Matches both a plain "SelectionList" notification and the dotted
            ' "SelectionList.Title" form. The field itself must raise the dotted form for title
            ' edits to reach the header.
            Case NameOf(Me.SelectionListField.SelectionList), NameOf(Me.SelectionListField.SelectionList) & "." & NameOf(Me.SelectionListField.SelectionList.Title)
                RaisePropertyChanged(NameOf(Me.Header))
        End Select
    End Sub

    Public ReadOnly Property Header As String
        Get
            ' Fallback order is list title, then data node title, then table name, with "[none]"
            ' when no list is assigned. For example, an untitled list on a node titled "Customers"
            ' shows "Customers".
            If Me.SelectionListField.SelectionList Is Nothing Then
                Return "[none]"
            ElseIf Me.SelectionListField.SelectionList.Title <> "" Then
                Return Me.SelectionListField.SelectionList.Title
            ElseIf Me.SelectionListField.SelectionList.DataNode.Title <> "" Then
                Return Me.SelectionListField.SelectionList.DataNode.Title
            Else
                Return Me.SelectionListField.SelectionList.DataNode.TableName
            End If
        End Get
    End Property

End Class
