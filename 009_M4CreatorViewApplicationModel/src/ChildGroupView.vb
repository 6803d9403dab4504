' Wraps one candidate child group for a given parent group as a checkbox state and keeps IsChecked
' in step with the parent's ChildGroups collection. The constructor reads the current membership.
' Later changes to IsChecked add the child to that collection or remove it. A change is refused
' when it would make the parent a descendant of itself.
Imports GALNOTIA.ApplicationModel
Imports System.ComponentModel

''' <summary>
''' The ChildGroupView class represents the Childgroup objects of the parent Usergroup for other Usergroup objects and provides the GUI with a IsChecked property.
''' </summary>
Public Class ChildGroupView
  Implements INotifyPropertyChanged

  Private parentGroup As UserGroup

  Public Sub New(childGroup As UserGroup, parentGroup As UserGroup)
    If childGroup Is Nothing Then Throw New ArgumentNullException("childGroup")
    If parentGroup Is Nothing Then Throw New ArgumentNullException("parentGroup")
    Me.parentGroup = parentGroup
    Me.ChildGroup = childGroup
    ' The backing field starts False, so only the True branch runs the setter logic. Because the
    ' child is already contained, nothing is added, but the circular check still runs.
    If parentGroup.ChildGroups.Contains(childGroup) Then
      IsChecked = True
    Else
      IsChecked = False
    End If
  End Sub

  Public Property ChildGroup As UserGroup

  Private _IsChecked As Boolean
  Public Property IsChecked As Boolean
    Get
      Return _IsChecked
    End Get
    Set(value As Boolean)
      If _IsChecked <> value Then
        If value Then
          ' This check runs before any state changes, so a rejected selection leaves IsChecked and
          ' ChildGroups untouched. Unchecking is never blocked.
          If ChildGroup.AllChildGroups.Contains(parentGroup) Then Throw New DataException("This group is the parent group of the select group. Circular parent - child settings are not allowed.")
        End If
        _IsChecked = value
        ' Listeners are notified before ChildGroups is updated, so a handler reading the
        ' collection here still sees the old membership.
        RaisePropertyChanged("IsChecked")
        If _IsChecked Then
          ' The Contains guards keep ChildGroups free of duplicates and never try to remove an
          ' absent group.
          If Not parentGroup.ChildGroups.Contains(ChildGroup) Then parentGroup.ChildGroups.Add(ChildGroup)
        Else
          If parentGroup.ChildGroups.Contains(ChildGroup) Then parentGroup.ChildGroups.Remove(ChildGroup)
        End If
      End If
    End Set
  End Property

#Region "INotifyPropertyChanged"     ' ========================================================================================================

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
  ''' <summary>
  ''' Raises Event PropertyChanged.
  ''' </summary>
  Protected Sub RaisePropertyChanged(ByVal propertyName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
  End Sub

#End Region

End Class
