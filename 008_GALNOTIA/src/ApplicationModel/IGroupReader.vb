' Returns role names for a user's full name, with property-change notification inherited from
' INotifyPropertyChanged.
Imports System.ComponentModel

Namespace ApplicationModel
    Public Interface IGroupReader
        Inherits INotifyPropertyChanged

        Function GetRoles(userFullName As String) As List(Of String)

    End Interface
End Namespace
