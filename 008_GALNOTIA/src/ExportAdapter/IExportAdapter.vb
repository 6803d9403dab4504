' Export target with overloads that accept a DataTable, a whole DataSet or a Search.
Imports System.Data
Imports GALNOTIA.DataAdapter
Imports GALNOTIA.EmployModel

Namespace ExportAdapter

    Public Interface IExportAdapter

        Sub Export(dataTable As DataTable)
        Sub Export(dataSet As DataSet)
        Sub Export(search As Search)

    End Interface

End Namespace
