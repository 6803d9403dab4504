' Observable collection of nodes, so bound views see additions and removals.
Imports System.Collections.ObjectModel

Namespace EmployModel

    Public Class EmployNodes
        Inherits ObservableCollection(Of EmployNode)

    End Class

End Namespace
