' Serializable pair of column names, one for a parent ID and one for a child ID, that tells
' listeners through PropertyChanged whenever either name is set.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Namespace ApplicationModel
<DataContract>
Public Class IDColumns
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised on every assignment, even when the new value equals the old one; the property name is
    ''' passed as a literal string, so renaming a property means updating that string too.
    ''' </summary>
    Protected Overridable Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    <DataMember> Public Property ParentIDColumn() As String
        Get
            Return _ParentIDColumn
        End Get
        Set(value As String)
            _ParentIDColumn = value
            RaisePropertyChanged("ParentIDColumn")
        End Set
    End Property
    Private _ParentIDColumn As String

    <DataMember> Public Property ChildIDColumn() As String
        Get
            Return _ChildIDColumn
        End Get
        Set(value As String)
            _ChildIDColumn = value
            RaisePropertyChanged("ChildIDColumn")
        End Set
    End Property
    Private _ChildIDColumn As String

End Class
End Namespace
