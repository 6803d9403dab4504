' Reads, writes and deletes news items in the M4News table. Reading builds its own SQL and maps
' each returned row onto a NewsItem by hand. Writing and deleting instead fill a NodeData for the
' M4News root node and pass it to NodeDataAdapter. That node is looked up once and cached in a
' shared field. The read side only returns items whose show window covers today's date.
Namespace DataAdapter
  Public Class NewsDataAdapter

    ''' <summary>
    ''' Shared cache of the M4News root node, used by every write and delete in the process.
    ''' </summary>
    Private Shared _NewsDataNode As ApplicationModel.DataNode
    ''' <summary>
    ''' Looks up the node on the first call and returns the cached instance on later calls.
    ''' </summary>
    Private Shared Function GetNewsDataNode() As ApplicationModel.DataNode
      If _NewsDataNode Is Nothing Then
        _NewsDataNode = M4App.AppModelDataNode.AppDataModel.GetRootNode("M4News")
      End If
      Return _NewsDataNode
    End Function

    ''' <summary>
    ''' Returns a new collection ordered newest MessageDate first; a null list throws, and an empty
    ''' list returns an empty collection without querying, which also avoids sending an empty IN ()
    ''' clause.
    ''' </summary>
    Public Shared Function ReadNews(newsGroupIDs As List(Of Guid), publishOnly As Boolean) As ObjectModel.ObservableCollection(Of News.NewsItem)
      Dim newsItem As News.NewsItem
      Dim newsTable As DataTable

      Dim readNewsList As New ObjectModel.ObservableCollection(Of News.NewsItem)
      If newsGroupIDs Is Nothing Then Throw New ArgumentNullException("newsGroupIDs")
      If newsGroupIDs.Count = 0 Then Return readNewsList
      newsTable = GetNewsTable(newsGroupIDs, publishOnly)
      For Each newsRow As DataRow In newsTable.Rows
        ' Every listed column is converted directly, so a NULL in a date or Boolean column makes
        ' CDate or CBool throw.
        newsItem = New News.NewsItem(False)
        newsItem.M4ID = M4App.DBAdapter.ConvertToGuid(newsRow("M4ID"))
        newsItem.M4Date = CDate(newsRow("M4Date"))
        newsItem.M4User = newsRow("M4User").ToString
        newsItem.Title = newsRow("Title").ToString
        newsItem.NewsGroupID = M4App.DBAdapter.ConvertToGuid(newsRow("NewsGroupID"))
        newsItem.ShowFrom = CDate(newsRow("ShowFrom"))
        newsItem.ShowTo = CDate(newsRow("ShowTo"))
        newsItem.Message = newsRow("Message").ToString
        newsItem.MessageDate = CDate(newsRow("MessageDate"))
        newsItem.ShowMarquee = CBool(newsRow("ShowMarquee"))
        newsItem.Publish = CBool(newsRow("Publish"))
        ' Marked as loaded only after all fields are copied from the row.
        newsItem.IsLoaded = True
        readNewsList.Add(newsItem)
      Next
      Return readNewsList
    End Function

    Private Shared Function GetNewsTable(newsGroupIDs As List(Of Guid), publishOnly As Boolean) As DataTable
      Dim groupIDs As New List(Of String)
      Dim CommandSQL As String
      Dim dbCommand As DBInterface.DBCommand
      Dim parameter As DBInterface.Parameter

      parameter = New DBInterface.Parameter
      Dim LeftQuote As String = M4App.DBAdapter.LeftQuote
      Dim RightQuote As String = M4App.DBAdapter.RightQuote

      CommandSQL = "SELECT"
      CommandSQL &= vbCrLf & LeftQuote & "M4ID" & RightQuote & ","
      CommandSQL &= vbCrLf & LeftQuote & "M4Date" & RightQuote & ","
      CommandSQL &= vbCrLf & LeftQuote & "M4User" & RightQuote & ","
      CommandSQL &= vbCrLf & LeftQuote & "Title" & RightQuote & ","
      CommandSQL &= vbCrLf & LeftQuote & "NewsGroupID" & RightQuote & ","
      CommandSQL &= vbCrLf & LeftQuote & "MessageDate" & RightQuote & ","
      CommandSQL &= vbCrLf & LeftQuote & "ShowFrom" & RightQuote & ","
      CommandSQL &= vbCrLf & LeftQuote & "ShowTo" & RightQuote & ","
      CommandSQL &= vbCrLf & LeftQuote & "Message" & RightQuote & ","
      CommandSQL &= vbCrLf & LeftQuote & "ShowMarquee" & RightQuote & ","
      CommandSQL &= vbCrLf & LeftQuote & "Publish" & RightQuote
      CommandSQL &= vbCrLf & "FROM " & LeftQuote & "M4News" & RightQuote
      CommandSQL &= vbCrLf & "WHERE " & LeftQuote & "NewsGroupID" & RightQuote & " In ("
      For Each newsGroupID As Guid In newsGroupIDs
        ' Each Guid goes through the adapter's ConvertToString so the literal matches how that
        ' database stores group IDs.
        groupIDs.Add("'" & M4App.DBAdapter.ConvertToString(newsGroupID) & "'")
      Next
      CommandSQL &= String.Join(",", groupIDs) & ")"
      If publishOnly Then
        CommandSQL &= vbCrLf & "AND " & LeftQuote & "Publish" & RightQuote & " = 1"
      End If
      ' @CurrentDate is today at midnight. An item whose ShowTo is later today still passes the >=
      ' test. An item whose ShowFrom is later today fails the <= test, so it only appears from the
      ' next day.
      CommandSQL &= vbCrLf & "AND " & LeftQuote & "ShowFrom" & RightQuote & " <= @CurrentDate"
      CommandSQL &= vbCrLf & "AND " & LeftQuote & "ShowTo" & RightQuote & " >= @CurrentDate"
      CommandSQL &= vbCrLf & "ORDER BY " & LeftQuote & "MessageDate" & RightQuote & " DESC"

      dbCommand = New DBInterface.DBCommand(CommandSQL)
      parameter = New DBInterface.Parameter
      parameter.DataType = ApplicationModel.DataType.DateTimeData
      parameter.Name = "@CurrentDate"
      parameter.Value = Now.Date
      dbCommand.Parameters.Add(parameter)

      Return M4App.DBAdapter.GetTable(dbCommand)
    End Function

    ''' <summary>
    ''' Copies the editable fields into a NodeData keyed by column name; the item's M4ID decides
    ''' which row NodeDataAdapter.WriteNode works on.
    ''' </summary>
    Public Shared Sub WriteNewsItem(newsItem As News.NewsItem)
      If newsItem Is Nothing Then Throw New ArgumentNullException("newsItem")
      Dim nodeData As New NodeData(GetNewsDataNode)
      nodeData.M4ID = newsItem.M4ID
      nodeData.FieldValues.Add("Title", newsItem.Title)
      nodeData.FieldValues.Add("NewsGroupID", newsItem.NewsGroupID)
      nodeData.FieldValues.Add("MessageDate", newsItem.MessageDate)
      nodeData.FieldValues.Add("ShowFrom", newsItem.ShowFrom)
      nodeData.FieldValues.Add("ShowTo", newsItem.ShowTo)
      nodeData.FieldValues.Add("ShowMarquee", newsItem.ShowMarquee)
      nodeData.FieldValues.Add("Publish", newsItem.Publish)
      nodeData.FieldValues.Add("Message", newsItem.Message)
      GALNOTIA.DataAdapter.NodeDataAdapter.WriteNode(nodeData)
    End Sub

    ''' <summary>
    ''' Only the M4ID is needed to identify the row handed to NodeDataAdapter.DeleteNode.
    ''' </summary>
    Public Shared Sub DeleteNewsItem(newsItem As News.NewsItem)
      Dim nodeData As NodeData

      If newsItem Is Nothing Then Throw New ArgumentNullException("newsItem")
      nodeData = New NodeData(GetNewsDataNode)
      nodeData.M4ID = newsItem.M4ID
      GALNOTIA.DataAdapter.NodeDataAdapter.DeleteNode(nodeData)
    End Sub

  End Class
End Namespace
