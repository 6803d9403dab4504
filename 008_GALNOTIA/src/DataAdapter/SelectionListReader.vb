' Turns a SelectionList definition into SelectionItems. GetTable builds one SELECT from the list's
' fields, with the value column, the header, attached and M4Selectable columns, WHERE clauses from
' each field's filter, and ORDER BY from the order fields. It runs that query on the list's own
' data node adapter. ReadSelectionList then walks the rows and, for each one, fills the value,
' selectability, attached values and image paths. It also builds a display header, either by
' joining the header values or by filling a template.
Imports GALNOTIA.EmployModel
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.DBInterface
Imports GALNOTIA.DataAdapter

Namespace DataAdapter

  Public Class SelectionListReader

    ''' <summary>
    ''' Throws on a null list, then makes one SelectionItem per returned row, in query order.
    ''' </summary>
    Public Shared Function ReadSelectionList(selectionList As SelectionList) As SelectionItems
      Dim selectionData As DataTable
      Dim selectionItems As New SelectionItems
      Dim selectionItem As SelectionItem
      Dim headerValues As New List(Of String)
      Dim headerTemplate As String = ""
      Dim imagePath As ImagePathProperties

      If selectionList Is Nothing Then Throw New ArgumentNullException("selectionList")
      selectionData = GetTable(selectionList)
      For Each dataRow As DataRow In selectionData.Rows
        selectionItem = New SelectionItem
        selectionItem.Value = dataRow.Item(selectionList.ValueField.ColumnName)
        ' Each row starts from a fresh value list or from the untouched template. Without this
        ' reset, values from the previous row would pile up or its placeholders would already be
        ' replaced.
        If selectionList.HeaderTemplate = "" Then
          headerValues = New List(Of String)
        Else
          headerTemplate = selectionList.HeaderTemplate
        End If
        For Each field As SelectionField In selectionList.Fields
          If field.DataField.ColumnName = "M4Selectable" Then
            ' CBool on a NULL M4Selectable value throws, so that column is expected to hold a
            ' value in every row.
            selectionItem.Selectable = CBool(dataRow.Item("M4Selectable"))
          End If
          If field.IsAttachedValue Then
            selectionItem.AttachedValues.Add(field.DataField.ColumnName, dataRow.Item(field.DataField.ColumnName))
          End If
          If field.IsHeaderValue Then
            ' Image path fields go into ImagePaths instead of the header text. When the field's
            ' properties name a repository, it is appended after a "|" separator.
            If field.DataField.DataType = DataType.ImagePathData Then
              imagePath = CType(field.DataField.DataProperties, ImagePathProperties)
              If imagePath.ImageRepository = "" Then
                selectionItem.ImagePaths.Add(dataRow.Item(field.DataField.ColumnName).ToString)
              Else
                selectionItem.ImagePaths.Add(dataRow.Item(field.DataField.ColumnName).ToString & "|" & imagePath.ImageRepository)
              End If
            Else
              If selectionList.HeaderTemplate = "" Then
                headerValues.Add(dataRow.Item(field.DataField.ColumnName).ToString)
              Else
                ' Replaces the "[ColumnName]" placeholder with the row value. With columns
                ' Name="Alpha" and City="Beta", the template "[Name] ([City])" gives "Alpha
                ' (Beta)", and placeholders with no matching header field stay as written.
                headerTemplate = headerTemplate.Replace("[" & field.DataField.ColumnName & "]", dataRow.Item(field.DataField.ColumnName).ToString)
              End If
            End If
          End If
        Next
        If selectionList.HeaderTemplate = "" Then
          ' With no template, header values are joined in field order, so the values Alpha and
          ' Beta become "Alpha, Beta".
          selectionItem.Header = String.Join(", ", headerValues)
        Else
          selectionItem.Header = headerTemplate
        End If
        selectionItems.Add(selectionItem)
      Next
      Return selectionItems
    End Function

    ''' <summary>
    ''' Throws a StandardException when no value field or no header field is defined. Otherwise it
    ''' returns the rows produced by the assembled query.
    ''' </summary>
    Private Shared Function GetTable(selectionList As SelectionList) As DataTable
      Dim selectionListSQL As String
      Dim dbCommand As New DBCommand
      Dim parameter As Parameter
      Dim fieldNames As New List(Of String)
      Dim orderList As New List(Of String)
      Dim filterList As New List(Of String)
      Dim leftQuote As String = selectionList.DataNode.DBAdapter.LeftQuote
      Dim rightQuote As String = selectionList.DataNode.DBAdapter.RightQuote
      Dim isHeaderValue As Boolean

      If selectionList.ValueField Is Nothing Then
        Throw New GALNOTIA.Exceptions.StandardException("For the selection list """ & selectionList.Header & """ is no value field defined.")
      End If

      For Each field As SelectionField In selectionList.Fields
        If field.IsHeaderValue Then
          isHeaderValue = True
        End If
        If field.IsHeaderValue OrElse field.IsAttachedValue OrElse field.DataField.ColumnName = "M4Selectable" Then
          fieldNames.Add(field.DataField.QuotedFullColumnName)
        End If
        ' The value column is added in the first loop pass unless it was just added as that
        ' field's column, so it is selected even when no field lists it.
        If Not fieldNames.Contains(selectionList.ValueField.QuotedFullColumnName) Then
          fieldNames.Add(selectionList.ValueField.QuotedFullColumnName)
        End If

        If Not field.DataFilter.IsEmpty Then
          ' A filter whose value is Nothing cannot be bound as a parameter, so Equal becomes IS
          ' NULL, Unequal becomes IS NOT NULL, and any other comparison throws.
          If field.DataFilter.FilterValue Is Nothing Then
            Select Case field.DataFilter.ComparisonType
              Case ApplicationModel.ComparisonType.Equal
                filterList.Add(field.DataField.QuotedFullColumnName & " IS NULL")
              Case ApplicationModel.ComparisonType.Unequal
                filterList.Add(field.DataField.QuotedFullColumnName & " IS NOT NULL")
              Case Else
                Throw New Exception("SelectionListReader.GetTable: Unexpected ComparisonType for NULL value: " & field.DataFilter.ComparisonType.ToString)
            End Select
          Else
            ' Non-null filter values are bound through a parameter named after the field's
            ' ParameterKey, typed with the field's data type.
            filterList.Add(field.DataField.QuotedFullColumnName & " " & DataFilter.GetComparisonSymbol(field.DataFilter.ComparisonType) & " @" & field.DataField.ParameterKey)
            parameter = New Parameter
            parameter.Name = "@" & field.DataField.ParameterKey
            parameter.DataType = field.DataField.DataType
            parameter.Value = field.DataFilter.FilterValue
            dbCommand.Parameters.Add(parameter)
          End If
        End If

        If field.IsOrderValue Then
          ' Order columns use the bare quoted column name, while the SELECT list uses the fully
          ' qualified name.
          orderList.Add(leftQuote & field.DataField.ColumnName & rightQuote)
        End If
      Next

      ' Checked after the loop, so a list with no fields at all also ends here.
      If Not isHeaderValue Then
        Throw New GALNOTIA.Exceptions.StandardException("For SelectionList """ & selectionList.Header & """ are no header fields defined.")
      End If

      selectionListSQL = "SELECT"
      selectionListSQL &= vbCrLf & String.Join("," & vbCrLf, fieldNames)
      selectionListSQL &= vbCrLf & "FROM " & selectionList.DataNode.QuotedTableName
      ' Filters are joined with AND. WHERE and ORDER BY are left out entirely when their lists are
      ' empty.
      If filterList.Count > 0 Then
        selectionListSQL &= vbCrLf & "WHERE"
        selectionListSQL &= vbCrLf & String.Join(vbCrLf & "AND ", filterList)
      End If
      If orderList.Count > 0 Then
        selectionListSQL &= vbCrLf & "ORDER BY"
        selectionListSQL &= vbCrLf & String.Join(vbCrLf & ", ", orderList)
      End If

      dbCommand.CommandText = selectionListSQL
      Return selectionList.DataNode.DBAdapter.GetTable(dbCommand)
    End Function

  End Class
End Namespace
