Namespace EmployElements

    ''' <summary>
    ''' Navigation node of a search result list. Records opened from the list are shown below it.
    ''' </summary>
    Public Class SearchResultView
        Inherits ComponentView

        Public Sub New(componentView As ComponentView, searchView As SearchView, search As Search, componentCommons As ComponentCommons)
            MyBase.New(componentView)
            Me.SearchView = searchView
            Me.Search = search
            Me.ComponentCommons = componentCommons
            Header = search.AccessModelNode.Header & " (" & search.Result.Rows.Count & ")"
        End Sub

        Public ReadOnly Property SearchView As SearchView

        Public ReadOnly Property Search As Search

        Public ReadOnly Property ComponentCommons As ComponentCommons

        Private _SelectedItem As DataRowView
        ''' <summary>The selected row of the result list.</summary>
        Public Property SelectedItem As DataRowView
            Get
                Return _SelectedItem
            End Get
            Set(value As DataRowView)
                _SelectedItem = value
                RaisePropertyChanged("SelectedItem")
            End Set
        End Property

        ''' <summary>
        ''' Runs the same search command again, with the parameter values it had. A failure is shown,
        ''' since the result list calls this from a click.
        ''' </summary>
        Public Sub Refresh()
            Try
                Search.RefreshOnly = True
                SearchView.GetSearchReader(Search.AccessModelNode).ReadSearchResult(Search)
                SelectedItem = Nothing
                Header = Search.AccessModelNode.Header & " (" & Search.Result.Rows.Count & ")"
                RaisePropertyChanged("Search")
            Catch ex As Exception
                M4View.Messaging.MessageView.Show("Exception in SearchResultView.Refresh:" & vbCrLf & ex.Message, ex)
            End Try
        End Sub

    End Class

End Namespace
