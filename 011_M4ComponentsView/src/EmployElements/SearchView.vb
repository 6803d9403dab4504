Namespace EmployElements

    ''' <summary>
    ''' The search form of a record component: its visible parameters, the search, the export and
    ''' the new record. The component handles the events and opens what they hand on.
    ''' </summary>
    Public Class SearchView
        Inherits DataObject

        Public Event WillOpenEmployList(ByRef cancel As Boolean)
        Public Event EmployListOpened(search As Search)
        Public Event AddEmploy(parentView As ComponentView, addedView As ComponentView)

        Public Sub New(accessModelNode As AccessModelNode, componentCommons As ComponentCommons)
            Me.AccessModelNode = accessModelNode
            Me.ComponentCommons = componentCommons
            For Each parameter In accessModelNode.SearchParameters
                If parameter.IsVisible Then SearchParameterViews.Add(New SearchParameterView(parameter, componentCommons))
            Next
        End Sub

        Public ReadOnly Property AccessModelNode As AccessModelNode

        Public ReadOnly Property ComponentCommons As ComponentCommons

        ''' <summary>The component's navigation node, below which new records are added.</summary>
        Public Property ComponentView As ComponentView

        Public ReadOnly Property SearchParameterViews As New ObservableCollection(Of SearchParameterView)

        ''' <summary>The node's search reader, else its model's, else the generated SQL search.</summary>
        Public Shared Function GetSearchReader(accessModelNode As AccessModelNode) As ISearchReader
            Return If(accessModelNode.SearchReaderObject, New SearchReader)
        End Function

        Private Function ReadSearch(resultType As SearchResultType) As Search
            If Not AccessModelNode.SearchPermission() Then
                Throw New PermissionException(Tools.Resources.GetString("ExprNoSearchPermission"))
            End If
            Dim search As New Search(AccessModelNode, AccessModelNode.SearchParameters) With {
                .ResultType = resultType,
                .UseOrForSearchParameters = AccessModelNode.UseOrForSearchParameters}
            GetSearchReader(AccessModelNode).ReadSearchResult(search)
            Return search
        End Function

        ''' <summary>Searches unless a handler cancels, then hands the result on.</summary>
        Public Sub OpenEmployList()
            Dim cancel As Boolean
            RaiseEvent WillOpenEmployList(cancel)
            If cancel Then Exit Sub
            Dim search = ReadSearch(SearchResultType.EmployList)
            For Each parameter In AccessModelNode.SearchParameters
                If parameter.ResetOnSearch Then parameter.Reset()
            Next
            RaiseEvent EmployListOpened(search)
        End Sub

        ''' <summary>Exports the export search through the node's export adapter, CSV by default.</summary>
        Public Sub OnExport()
            Dim search = ReadSearch(SearchResultType.Export)
            Dim exportAdapter = If(AccessModelNode.ExportAdapterObject, New GALNOTIA.ExportAdapter.CSVExportAdapter)
            exportAdapter.Export(search)
        End Sub

        Public Sub Reset()
            For Each parameter In AccessModelNode.SearchParameters
                parameter.Reset()
            Next
        End Sub

        ''' <summary>Creates a new record and hands its view on to be shown.</summary>
        Public Sub AddRecord()
            Dim view As New EmployView(ComponentView, New EmployRow(AccessModelNode), Nothing, ComponentCommons)
            RaiseEvent AddEmploy(ComponentView, view)
        End Sub

    End Class

End Namespace
