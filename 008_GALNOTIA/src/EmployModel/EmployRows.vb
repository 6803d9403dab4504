' Observable collection of rows, so bound views see changes.
Imports System.Collections.ObjectModel

Namespace EmployModel

    Public Class EmployRows
        Inherits ObservableCollection(Of EmployRow)

    End Class

End Namespace
