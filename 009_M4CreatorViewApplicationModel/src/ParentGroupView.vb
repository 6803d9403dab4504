' Holds a user group together with its child group views and assigned user views, as observable
' collections for binding. Each collection is created empty on first read. Replacing a whole
' collection raises PropertyChanged, while adding or removing items is reported by the collection
' itself.
Imports GALNOTIA.ApplicationModel
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Public Class ParentGroupView
    Implements INotifyPropertyChanged
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    Public Property ParentGroup As UserGroup
    Sub New(group As UserGroup)
        Me.ParentGroup = group
    End Sub
    Private _ChildGroups As ObservableCollection(Of ChildGroupView)
    Public Property ChildGroups As ObservableCollection(Of ChildGroupView)
        Get
            ' Creating the collection here raises no PropertyChanged; only the setter notifies.
            If _ChildGroups Is Nothing Then
                _ChildGroups = New ObservableCollection(Of ChildGroupView)
            End If
            Return _ChildGroups
        End Get
        Set(value As ObservableCollection(Of ChildGroupView))
            _ChildGroups = value
            RaisePropertyChanged("ChildGroups")
        End Set
    End Property
    Private _AssignedUserViews As ObservableCollection(Of GroupUserView)
    Public Property AssignedUserViews As ObservableCollection(Of GroupUserView)
        Get
            If _AssignedUserViews Is Nothing Then
                _AssignedUserViews = New ObservableCollection(Of GroupUserView)
            End If
            Return _AssignedUserViews
        End Get
        Set(value As ObservableCollection(Of GroupUserView))
            ' Assigning Nothing is kept, and the next read then creates a fresh empty collection.
            _AssignedUserViews = value

            RaisePropertyChanged("AssignedUserViews")
        End Set
    End Property
End Class
