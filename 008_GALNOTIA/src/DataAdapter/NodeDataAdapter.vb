' Reads and writes rows of the table a DataNode describes, building parameterized SQL from a
' NodeData, which pairs that DataNode with an optional M4ID and a column-name-to-value dictionary.
' WriteNode asks NodeExists first and then routes to UpdateNode or InsertNode. DeleteNode also
' checks existence first, then calls Delete. Each of these can copy the stored row into the
' history table through InsertHistory. Insert and update both stamp M4User and M4Date from M4App,
' then let AddCustomColumns append only those FieldValues entries whose keys are known field
' names. GetDataTable selects all standard, ID and custom columns and turns each supplied value
' into an equality filter. Identifiers are wrapped in the adapter's left and right quote strings
' throughout.
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.DBInterface
Imports GALNOTIA.Exceptions



Namespace DataAdapter

    Public Class NodeDataAdapter


        ''' <summary>
        ''' Reports success as True. Any exception, including the null check below, is swallowed and
        ''' turned into False. The affected-row count that UpdateNode returns is discarded, so an
        ''' update that matches no row still yields True unless Execute itself throws.
        ''' </summary>
        Public Shared Function TryUpdateNode(nodeData As NodeData) As Boolean

            Try

                If nodeData Is Nothing Then Throw New ArgumentNullException(NameOf(nodeData))

                UpdateNode(nodeData)
                Return True

            Catch ex As Exception

                Return False

            End Try

        End Function

        ''' <summary>
        ''' Acts as an upsert. It updates when a row with this M4ID exists and inserts otherwise.
        ''' When it inserts, a freshly generated ID is written back into nodeData.M4ID, so the
        ''' caller can read the new key afterwards.
        ''' </summary>
        Public Shared Sub WriteNode(nodeData As NodeData)

            If nodeData Is Nothing Then Throw New ArgumentNullException(NameOf(nodeData))
            If nodeData.DataNode Is Nothing Then Throw New StandardException("NodeData.DataNode IS NULL.")

            ' NodeExists returns False for an empty M4ID, so a NodeData without an ID always takes
            ' the insert branch.
            If NodeExists(nodeData) Then
                UpdateNode(nodeData)
            Else
                ' A new Guid is assigned only when none is set. A caller-supplied M4ID with no
                ' matching row is inserted under that same ID.
                If Not nodeData.M4ID.HasValue Then nodeData.M4ID = Guid.NewGuid
                InsertNode(nodeData)
            End If

            ' History is copied after the insert or update, so the history row holds the values
            ' just written.
            If nodeData.DataNode.WriteHistory Then
                InsertHistory(nodeData)
            End If

        End Sub

        ''' <summary>
        ''' Requires a DataNode, an M4ID and an existing row. A missing row raises
        ''' RecordNotFoundException rather than passing silently.
        ''' </summary>
        Public Shared Sub DeleteNode(nodeData As NodeData)

            If nodeData Is Nothing Then Throw New ArgumentNullException(NameOf(nodeData))
            If nodeData.DataNode Is Nothing Then Throw New StandardException("NodeData.DataNode IS NULL.")
            If Not nodeData.M4ID.HasValue Then Throw New StandardException("NodeData.M4ID IS NULL.")

            If NodeExists(nodeData) Then

                ' The history copy is taken before Delete because InsertHistory reads the live
                ' row, which would be gone afterwards.
                If nodeData.DataNode.WriteHistory Then
                    InsertHistory(nodeData)
                End If

                Delete(nodeData)

            Else

                Throw New RecordNotFoundException(nodeData.DataNode, nodeData.M4ID)

            End If

        End Sub

#Region " Private "

        ''' <summary>
        ''' Issues a DELETE keyed only on M4ID. DeleteNode has already confirmed that the row
        ''' exists.
        ''' </summary>
        Private Shared Sub Delete(nodeData As NodeData)

            Dim sql As String
            Dim command As New DBCommand
            Dim parameter As Parameter
            Dim leftQuote As String = nodeData.DataNode.DBAdapter.LeftQuote
            Dim rightQuote As String = nodeData.DataNode.DBAdapter.RightQuote

            sql = "DELETE FROM " & nodeData.DataNode.QuotedTableName

            sql &= vbNewLine & "WHERE " & leftQuote & "M4ID" & rightQuote & " = @M4ID"

            command.CommandText = sql

            parameter = New Parameter
            parameter.Name = "@M4ID"
            parameter.DataType = DataType.GUIDData
            parameter.Value = nodeData.M4ID
            command.Parameters.Add(parameter)

            nodeData.DataNode.DBAdapter.Execute(command)

        End Sub

        Private Shared Sub InsertNode(nodeData As NodeData)

            Dim columns As New List(Of String)
            Dim parameterList As New List(Of String)
            Dim sql As String
            Dim command As DBCommand
            Dim parameter As Parameter
            Dim leftQuote As String = nodeData.DataNode.DBAdapter.LeftQuote
            Dim rightQuote As String = nodeData.DataNode.DBAdapter.RightQuote

            command = New DBCommand

            columns.Add("M4ID")
            parameter = New Parameter
            parameter.DataType = DataType.GUIDData
            parameter.Name = "@M4ID"
            parameter.Value = nodeData.M4ID
            command.Parameters.Add(parameter)

            columns.Add("M4Date")
            parameter = New Parameter
            parameter.Name = "@M4Date"
            parameter.DataType = DataType.DateTimeData
            parameter.Value = M4App.AppTime
            command.Parameters.Add(parameter)

            columns.Add("M4User")
            parameter = New Parameter
            parameter.Name = "@M4User"
            ' No DataType is assigned to this parameter, so it keeps whatever default Parameter
            ' has.
            parameter.Value = M4App.UserFullName
            command.Parameters.Add(parameter)

            ' Appends the custom columns and their parameters together, keeping both lists aligned
            ' for the VALUES clause below.
            AddCustomColumns(nodeData, command, columns)

            sql = "INSERT INTO " & nodeData.DataNode.QuotedTableName
            sql &= vbNewLine & "(" & FormatFieldList(columns, leftQuote, rightQuote) & ")"

            For Each column In columns
                parameterList.Add("@" & column)
            Next

            sql &= vbNewLine & "VALUES(" & String.Join("," & vbNewLine, parameterList) & ")"

            command.CommandText = sql

            nodeData.DataNode.DBAdapter.Execute(command)

        End Sub

        Private Shared Function UpdateNode(nodeData As NodeData) As Integer

            Dim columns As New List(Of String)
            Dim sql As String
            Dim command As DBCommand
            Dim setClause As List(Of String)
            Dim parameter As Parameter
            Dim leftQuote As String = nodeData.DataNode.DBAdapter.LeftQuote
            Dim rightQuote As String = nodeData.DataNode.DBAdapter.RightQuote

            command = New DBCommand

            columns.Add("M4User")
            parameter = New Parameter
            parameter.Name = "@M4User"
            parameter.Value = M4App.UserFullName
            command.Parameters.Add(parameter)

            columns.Add("M4Date")
            parameter = New Parameter
            parameter.Name = "@M4Date"
            parameter.DataType = DataType.DateTimeData
            parameter.Value = M4App.AppTime
            command.Parameters.Add(parameter)

            AddCustomColumns(nodeData, command, columns)

            sql = "UPDATE " & nodeData.DataNode.QuotedTableName
            setClause = New List(Of String)
            For Each column In columns
                setClause.Add(leftQuote & column & rightQuote & " = @" & column)
            Next
            sql &= vbNewLine & "SET " & String.Join("," & vbNewLine, setClause)

            sql &= vbNewLine & "WHERE " & leftQuote & "M4ID" & rightQuote & " = @M4ID"
            parameter = New Parameter
            parameter.DataType = DataType.GUIDData
            parameter.Name = "@M4ID"
            parameter.Value = nodeData.M4ID
            command.Parameters.Add(parameter)

            command.CommandText = sql
            Return nodeData.DataNode.DBAdapter.Execute(command)

        End Function

        ''' <summary>
        ''' Copies the current stored row into the history table with INSERT ... SELECT.
        ''' FieldNames(True) supplies both the target and the source column lists, so the columns
        ''' pair up one to one. If no row carries this M4ID, nothing is copied.
        ''' </summary>
        Private Shared Sub InsertHistory(nodeData As NodeData)

            Dim columns As List(Of String) = nodeData.DataNode.FieldNames(True)
            Dim sql As String
            Dim command As DBCommand
            Dim parameter As Parameter
            Dim leftQuote As String = nodeData.DataNode.DBAdapter.LeftQuote
            Dim rightQuote As String = nodeData.DataNode.DBAdapter.RightQuote

            command = New DBCommand

            sql = "INSERT INTO " & nodeData.DataNode.QuotedHistoryTableName
            sql &= vbNewLine & "(" & FormatFieldList(columns, leftQuote, rightQuote) & ")"

            sql &= vbNewLine & "SELECT " & FormatFieldList(columns, leftQuote, rightQuote)
            ' The source table is quoted here from TableName with the adapter's quotes, rather
            ' than taken from QuotedTableName.
            sql &= vbNewLine & "FROM " & leftQuote & nodeData.DataNode.TableName & rightQuote

            sql &= vbNewLine & "WHERE " & leftQuote & "M4ID" & rightQuote & " =  @M4ID"

            parameter = New Parameter
            parameter.DataType = DataType.GUIDData
            parameter.Name = "@M4ID"
            parameter.Value = nodeData.M4ID
            command.Parameters.Add(parameter)

            command.CommandText = sql

            nodeData.DataNode.DBAdapter.Execute(command)

        End Sub

        ''' <summary>
        ''' Matches each FieldValues key against FieldNames(False). Keys that are not found are
        ''' skipped silently, so a misspelled name is dropped rather than rejected. For a match, the
        ''' column name written into the SQL comes from GetField(key).ColumnName, not from the
        ''' dictionary key.
        ''' </summary>
        Private Shared Sub AddCustomColumns(nodeData As NodeData, ByRef command As DBCommand, ByRef columns As List(Of String))

            Dim parameter As Parameter
            Dim column As DataField
            Dim dataFieldColumns As List(Of String) = nodeData.DataNode.FieldNames(False)

            For Each entry In nodeData.FieldValues
                If dataFieldColumns.Contains(entry.Key) Then
                    column = nodeData.DataNode.GetField(entry.Key)
                    columns.Add(column.ColumnName)
                    parameter = New Parameter
                    parameter.Name = "@" & column.ColumnName
                    parameter.Value = entry.Value
                    parameter.DataType = column.DataType
                    ' Type and size come from the field definition, so the stored value is bound
                    ' with the column's declared type and length.
                    parameter.Size = column.DataProperties.Size

                    command.Parameters.Add(parameter)
                End If
            Next

        End Sub

#End Region

        Public Shared Function GetDataTable(nodeData As NodeData) As DataTable

            Dim fields As New List(Of DataField)
            Dim columns As New List(Of String)
            Dim parameterList As New List(Of String)
            Dim command As New DBCommand
            Dim parameter As New Parameter
            Dim sql As String
            ' The quote strings come from M4App.DBAdapter, while the query itself runs on
            ' nodeData.DataNode.DBAdapter below.
            Dim leftQuote As String = M4App.DBAdapter.LeftQuote
            Dim rightQuote As String = M4App.DBAdapter.RightQuote

            If nodeData Is Nothing Then Throw New ArgumentNullException(NameOf(nodeData))
            If nodeData.DataNode Is Nothing Then Throw New StandardException("NodeData.DataNode IS NULL.")

            '************************************************************************************************ 
            'For Base Types Add The Standard Fields
            '************************************************************************************************
            If nodeData.DataNode.DataNodeType = DataNodeType.M4Node Then
                For Each field In nodeData.DataNode.StandardFields
                    fields.Add(field)
                Next
            End If

            '************************************************************************************************ 
            'Add ID Fields
            '************************************************************************************************
            For Each field In nodeData.DataNode.IDFields
                fields.Add(field)
            Next

            '************************************************************************************************ 
            'Add The Custom Fields
            '************************************************************************************************
            For Each field In nodeData.DataNode.Fields
                fields.Add(field)
            Next

            '************************************************************************************************ 
            'Build The Column Lists
            '************************************************************************************************
            For Each field In fields

                columns.Add(field.ColumnName)

                ' Matching here is on ColumnName against the dictionary keys. Unlike
                ' AddCustomColumns, ID and standard fields can therefore be used as filters too.
                If nodeData.FieldValues.ContainsKey(field.ColumnName) Then
                    parameterList.Add(field.ColumnName)
                    parameter = New Parameter
                    parameter.Name = "@" & field.ColumnName
                    parameter.DataType = field.DataType
                    parameter.Size = field.DataProperties.Size
                    parameter.Value = nodeData.FieldValues(field.ColumnName)
                    command.Parameters.Add(parameter)
                End If

            Next

            '************************************************************************************************ 
            'Build The Sql Statement
            '************************************************************************************************
            sql = "SELECT"
            ' Produces the same quoted, comma-and-newline-separated list as FormatFieldList.
            sql &= vbNewLine & leftQuote & String.Join(rightQuote & "," & vbNewLine & leftQuote, columns) & rightQuote
            sql &= vbNewLine & "FROM " & nodeData.DataNode.QuotedTableName

            '************************************************************************************************ 
            'If we have identifiers add a where clause
            '************************************************************************************************
            If parameterList.Count > 0 Then

                ' Every supplied value adds one equality test, and all of them must hold for a row
                ' to be returned.
                Dim conditions As New List(Of String)
                For Each param In parameterList
                    conditions.Add(leftQuote & param & rightQuote & " = @" & param)
                Next

                sql &= vbNewLine & "WHERE"
                sql &= vbNewLine & String.Join(vbNewLine & "AND ", conditions)
            End If


            '************************************************************************************************ 
            'Get The Table
            '************************************************************************************************
            command.CommandText = sql
            Return nodeData.DataNode.DBAdapter.GetTable(command)

        End Function

        ''' <summary>
        ''' Returns False without querying when M4ID is empty. Otherwise it counts the rows with
        ''' that M4ID and reports whether the count is nonzero. DataNode is dereferenced before the
        ''' M4ID check, so a NodeData without a DataNode fails here even when its M4ID is empty.
        ''' </summary>
        Public Shared Function NodeExists(nodeData As NodeData) As Boolean

            If nodeData Is Nothing Then Throw New ArgumentNullException(NameOf(nodeData))

            Dim sql As String
            Dim command As DBCommand
            Dim parameter As Parameter
            Dim leftQuote As String = nodeData.DataNode.DBAdapter.LeftQuote
            Dim rightQuote As String = nodeData.DataNode.DBAdapter.RightQuote

            If Not nodeData.M4ID.HasValue Then
                Return False
            End If

            sql = "SELECT COUNT(*) AS NUM"
            sql &= vbNewLine & "FROM " & nodeData.DataNode.QuotedTableName
            sql &= vbNewLine & "WHERE " & leftQuote & "M4ID" & rightQuote & " =  @M4ID"

            command = New DBCommand(sql)

            parameter = New Parameter
            parameter.DataType = DataType.GUIDData
            parameter.Name = "@M4ID"
            parameter.Value = nodeData.M4ID
            command.Parameters.Add(parameter)

            ' Reads Rows(0) directly, since a COUNT(*) query without GROUP BY returns exactly one
            ' row.
            If CInt(nodeData.DataNode.DBAdapter.GetTable(command).Rows(0)("NUM")) = 0 Then
                Return False
            Else
                Return True
            End If

        End Function

        ''' <summary>
        ''' Wraps each name in the quotes and joins the names with a comma and a newline. For
        ''' example, {"A","B"} with quotes [ and ] gives "[A],", a newline, then "[B]". An empty
        ''' list yields just the two quote strings, not an empty string.
        ''' </summary>
        Public Shared Function FormatFieldList(fieldList As List(Of String), leftQuote As String, rightQuote As String) As String

            Return leftQuote & String.Join(rightQuote & "," & vbNewLine & leftQuote, fieldList) & rightQuote

        End Function

    End Class

    ''' <summary>
    ''' The request object passed to every NodeDataAdapter method. DataNode is fixed at
    ''' construction, M4ID is a public field that WriteNode may fill in, and FieldValues carries the
    ''' column values to write or filter on.
    ''' </summary>
    Public Class NodeData


        ''' <summary>
        ''' Accepts Nothing. The adapter methods check DataNode when they are called, not here.
        ''' </summary>
        Public Sub New(dataNode As GALNOTIA.ApplicationModel.DataNode)

            Me._DataNode = dataNode

        End Sub

        Private _DataNode As GALNOTIA.ApplicationModel.DataNode
        Public ReadOnly Property DataNode As GALNOTIA.ApplicationModel.DataNode
            Get
                Return _DataNode
            End Get
        End Property

        ''' <summary>
        ''' Nothing means no row key is known yet.
        ''' </summary>
        Public M4ID As Guid?

        Private _FieldValues As Dictionary(Of String, Object)
        Public ReadOnly Property FieldValues As Dictionary(Of String, Object)
            Get
                ' Created lazily on first access, so callers never receive Nothing and can add
                ' entries directly.
                If _FieldValues Is Nothing Then _FieldValues = New Dictionary(Of String, Object)
                Return _FieldValues
            End Get
        End Property

    End Class

End Namespace
