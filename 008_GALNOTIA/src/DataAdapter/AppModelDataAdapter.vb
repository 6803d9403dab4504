Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.DBInterface

Namespace DataAdapter

''' <summary>
''' Keeps application models in the M4AppModels table of AppModelDataNode.xml: the model's XML in
''' Value, and Title, AppModelKey, Version and IsLife beside it as columns, keyed by the model's Guid.
''' </summary>
Public Class AppModelDataAdapter

    Private Shared ReadOnly Property RootNode As DataRootNode
        Get
            Return M4App.AppModelDataNode.AppDataModel.GetRootNode("M4AppModels")
        End Get
    End Property

    ''' <summary>
    ''' Lists the stored models, newest first. Without a selected database the list is empty.
    ''' </summary>
    Public Shared Function ReadAppModelInfos() As List(Of AppModelInfo)
        Dim infos As New List(Of AppModelInfo)
        If M4App.DBAdapter Is Nothing Then Return infos

        Dim leftQuote As String = RootNode.DBAdapter.LeftQuote
        Dim rightQuote As String = RootNode.DBAdapter.RightQuote
        Dim columns As New List(Of String) From {"M4ID", "M4Date", "M4User", "Title", "AppModelKey", "Version", "IsLife"}
        Dim sql As String

        sql = "SELECT " & NodeDataAdapter.FormatFieldList(columns, leftQuote, rightQuote)
        sql &= vbCrLf & "FROM " & RootNode.QuotedTableName
        sql &= vbCrLf & "ORDER BY " & leftQuote & "M4Date" & rightQuote & " DESC"

        For Each row As DataRow In RootNode.DBAdapter.GetTable(sql).Rows
            infos.Add(New AppModelInfo With {
                .ID = RootNode.DBAdapter.ConvertToGuid(row("M4ID")),
                .LastDate = CDate(row("M4Date")),
                .LastUser = row("M4User").ToString,
                .Title = row("Title").ToString,
                .AppModelKey = row("AppModelKey").ToString,
                .Version = row("Version").ToString,
                .IsLife = Not IsDBNull(row("IsLife")) AndAlso CBool(row("IsLife"))})
        Next

        Return infos
    End Function

    Public Shared Function ReadAppModel(id As Guid) As AppModel
        Dim command As New DBCommand
        Dim dataTable As DataTable

        command.CommandText = "SELECT " & RootNode.DBAdapter.LeftQuote & "Value" & RootNode.DBAdapter.RightQuote &
                              vbCrLf & "FROM " & RootNode.QuotedTableName &
                              vbCrLf & "WHERE " & RootNode.DBAdapter.LeftQuote & "M4ID" & RootNode.DBAdapter.RightQuote & " = @M4ID"
        command.Parameters.Add(New Parameter With {.Name = "@M4ID", .DataType = DataType.GUIDData, .Value = id})

        dataTable = RootNode.DBAdapter.GetTable(command)
        If dataTable.Rows.Count = 0 Then Throw New RecordNotFoundException(RootNode, id)

        Return ReadAppModel(dataTable.Rows(0)("Value").ToString)
    End Function

    ''' <summary>
    ''' Reads a model from its XML, as written by SaveAppModel or exported to a file.
    ''' </summary>
    Public Shared Function ReadAppModel(xml As String) As AppModel
        Dim serializer As New Tools.XMLSerializer(Of AppModel)
        Return serializer.GetObject(xml)
    End Function

    ''' <summary>
    ''' Inserts the model under its Guid, or updates the row that already holds it.
    ''' </summary>
    Public Shared Sub SaveAppModel(appModel As AppModel)
        If appModel Is Nothing Then Throw New ArgumentNullException(NameOf(appModel))
        Dim serializer As New Tools.XMLSerializer(Of AppModel)
        Dim nodeData As New NodeData(RootNode)

        nodeData.M4ID = appModel.Guid
        nodeData.FieldValues.Add("Title", appModel.Title)
        nodeData.FieldValues.Add("AppModelKey", appModel.AppModelKey)
        nodeData.FieldValues.Add("Version", appModel.Version.VersionString)
        nodeData.FieldValues.Add("IsLife", appModel.IsLife)
        nodeData.FieldValues.Add("Value", serializer.GetXML(appModel, appModel.LibraryInfo))

        NodeDataAdapter.WriteNode(nodeData)
    End Sub

    Public Shared Sub DeleteAppModel(id As Guid)
        Dim nodeData As New NodeData(RootNode)
        nodeData.M4ID = id
        NodeDataAdapter.DeleteNode(nodeData)
    End Sub

End Class

End Namespace
