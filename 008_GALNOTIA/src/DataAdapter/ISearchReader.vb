' Reads results for a given Search, with property-change notification.
Imports System.ComponentModel

Namespace DataAdapter
    Public Interface ISearchReader
        Inherits INotifyPropertyChanged

        Sub ReadSearchResult(search As EmployModel.Search)

    End Interface
End Namespace
