' Writes a DataSet, a DataTable or a Search result as delimited text to a file the user picks in a
' save dialog. Optionally, the file is then opened in the application the system associates with
' it. Each overload builds one string per row, passing each value through FormatField. FormatField
' reads the cached Separator and Delimiter values, which the FieldSeparator and FieldDelimiter
' setters clear. The joined lines go to WriteData, which asks for a path, writes the file, and
' remembers the folder for the next dialog.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.Dialogs
Imports GALNOTIA.EmployModel

Namespace ExportAdapter

    <DataContract>
    Public Class CSVExportAdapter : Inherits DataObject : Implements IExportAdapter

        ''' <summary>
        ''' A null or empty value here means a tab is used; see Separator.
        ''' </summary>
        Private _FieldSeparator As String
        ''' <summary>
        ''' Field separator.
        ''' </summary>
        ''' <returns></returns>
        <DataMember,
         Browsable(True),
         Category("CSVExportAdapter"),
         Description("Separator used to separate fields. Leave blank to use tabulator key.")>
        Public Property FieldSeparator As String
            Get
                Return _FieldSeparator
            End Get
            Set(value As String)
                _FieldSeparator = value
                ' Clearing the cache makes Separator recompute on next read; without it an export
                ' would keep using the separator in force when Separator was first read.
                _separator = Nothing
                RaisePropertyChanged("FieldSeparator")
            End Set
        End Property

        Private _FieldDelimiter As String
        ''' <summary>
        ''' Character used to enclose fields.
        ''' </summary>
        ''' <returns></returns>
        <DataMember,
         Browsable(True),
         Category("CSVExportAdapter"),
         Description("Character used to enclose fields if they contain special characters like Separator or the FieldDelimiter itself. Leave blank to use double-quotes.")>
        Public Property FieldDelimiter As String
            Get
                Return _FieldDelimiter
            End Get
            Set(value As String)
                _FieldDelimiter = value
                ' Clearing the cache makes Delimiter recompute on next read, so a new value or a
                ' blank takes effect on the next export.
                _delimiter = Nothing
                RaisePropertyChanged("FieldDelimiter")
            End Set
        End Property

        ''' <summary>
        ''' Defaults to True, so exports start with the column names unless this is turned off.
        ''' </summary>
        Private _AddHeaderLine As Boolean = True
        ''' <summary>
        ''' Add first line with field headers.
        ''' </summary>
        ''' <returns></returns>
        <DataMember,
         Browsable(True),
         Category("CSVExportAdapter"),
         Description("Add line with column headers at the top of the file.")>
        Public Property AddHeaderLine As Boolean
            Get
                Return _AddHeaderLine
            End Get
            Set(value As Boolean)
                _AddHeaderLine = value
                RaisePropertyChanged("AddHeaderLine")
            End Set
        End Property

        ''' <summary>
        ''' Only values passed to FormatField with isNumericOrDate set are affected, and only the
        ''' Search overload sets it (date, date-time, integer, decimal and time columns).
        ''' </summary>
        Private _EncloseNumericAndDate As Boolean
        <DataMember,
         Browsable(True),
         Category("CSVExportAdapter"),
         Description("Enclose all fields with FieldDelimiter even if they don't contain special characters.")>
        Public Property EncloseNumericAndDate As Boolean
            Get
                Return _EncloseNumericAndDate
            End Get
            Set(value As Boolean)
                _EncloseNumericAndDate = value
                RaisePropertyChanged("EncloseNumericAndDate")
            End Set
        End Property

        ''' <summary>
        ''' When True this takes precedence in FormatField, so the special-character checks and
        ''' EncloseNumericAndDate no longer matter.
        ''' </summary>
        Private _EncloseAllFields As Boolean
        <DataMember,
         Browsable(True),
         Category("CSVExportAdapter"),
         Description("Enclose all fields with FieldDelimiter even if they don't contain special characters.")>
        Public Property EncloseAllFields As Boolean
            Get
                Return _EncloseAllFields
            End Get
            Set(value As Boolean)
                _EncloseAllFields = value
                RaisePropertyChanged("EncloseAllFields")
            End Set
        End Property

        ''' <summary>
        ''' Defaults to True; the doubling is applied to every field, enclosed or not, and always
        ''' targets the double quote, whatever Delimiter is.
        ''' </summary>
        Private _EscapeDoubleQuotes As Boolean = True
        ''' <summary>
        ''' Escape doubleQuotes of fields that are enclosed.
        ''' </summary>
        ''' <returns></returns>
        <DataMember,
         Browsable(True),
         Category("CSVExportAdapter"),
         Description("Escape double quotes with another double-quote.")>
        Public Property EscapeDoubleQuotes As Boolean
            Get
                Return _EscapeDoubleQuotes
            End Get
            Set(value As Boolean)
                _EscapeDoubleQuotes = value
                RaisePropertyChanged("EscapeDoubleQuotes")
            End Set
        End Property

        ''' <summary>
        ''' Not serialized and hidden from the property grid; it is derived from FieldDelimiter.
        ''' </summary>
        <IgnoreDataMember,
         Browsable(False)>
        Private ReadOnly Property Delimiter As String
            Get
                If _delimiter Is Nothing Then
                    ' VB treats Nothing as equal to "", so an unset or empty FieldDelimiter falls
                    ' back to a double quote. The result is cached until FieldDelimiter changes.
                    If FieldDelimiter = "" Then
                        _delimiter = """"
                    Else
                        _delimiter = FieldDelimiter
                    End If
                End If
                Return _delimiter
            End Get
        End Property
        Private _delimiter As String

        <IgnoreDataMember,
         Browsable(False)>
        Private ReadOnly Property Separator As String
            Get
                If _separator Is Nothing Then
                    ' An unset or empty FieldSeparator falls back to a tab. This value is also
                    ' cached until FieldSeparator changes.
                    If FieldSeparator = "" Then
                        _separator = vbTab
                    Else
                        _separator = FieldSeparator
                    End If
                End If
                Return _separator
            End Get
        End Property
        Private _separator As String

        ''' <summary>
        ''' Defaults to True; used by WriteData only after a file was actually written.
        ''' </summary>
        Private _OpenInDefaultApp As Boolean = True
        <DataMember,
         Browsable(True),
         Category("CSVExportAdapter"),
         Description("Open CSV file in default application after export.")>
        Public Property OpenInDefaultApp As Boolean
            Get
                Return _OpenInDefaultApp
            End Get
            Set(value As Boolean)
                _OpenInDefaultApp = value
                RaisePropertyChanged("OpenInDefaultApp")
            End Set
        End Property

        Public Overloads Sub Export(dataSet As DataSet) Implements IExportAdapter.Export
            If dataSet Is Nothing Then Throw New NoRecordsException

            ' This throws only if no table has any rows. Tables are then exported in order with
            ' one dialog each, and an empty table among them is skipped.
            Dim hasRows As Boolean = False
            For Each table As DataTable In dataSet.Tables
                ' The row count is converted to Boolean, so any non-zero count counts as having
                ' rows.
                If table.Rows.Count Then
                    hasRows = True
                    Exit For
                End If
            Next
            If Not hasRows Then Throw New NoRecordsException

            For Each table As DataTable In dataSet.Tables
                ' Each call to the DataTable overload runs WriteData, so the user sees one save
                ' dialog per non-empty table, and cancelling one skips only that table.
                If table.Rows.Count > 0 Then Export(table)
            Next
        End Sub

        ''' <summary>
        ''' Every value is turned into text with ToString, with no per-type formatting; a DBNull
        ''' value becomes an empty string that still goes through FormatField, so EncloseAllFields
        ''' encloses it.
        ''' </summary>
        Public Overloads Sub Export(dataTable As DataTable) Implements IExportAdapter.Export
            Dim exportLines As New List(Of String)

            If dataTable Is Nothing Then Throw New NoRecordsException
            If dataTable.Rows.Count = 0 Then Throw New NoRecordsException

            Dim line As List(Of String)
            If AddHeaderLine Then
                line = New List(Of String)
                For Each col As DataColumn In dataTable.Columns
                    line.Add(FormatField(col.ColumnName))
                Next
                ' Header names get the same quoting and escaping of FormatField as other fields.
                exportLines.Add(String.Join(Separator, line))
            End If

            Dim field As String

            For Each row As DataRow In dataTable.Rows
                line = New List(Of String)
                For Each col As DataColumn In dataTable.Columns
                    ' Values are looked up by column name, in the table's column order, so each
                    ' row line lines up with the header line.
                    field = FormatField(row(col.ColumnName).ToString)
                    line.Add(field)
                Next
                exportLines.Add(String.Join(Separator, line))
            Next

            ' Rows are joined with CRLF and there is no line break after the last row.
            Dim data As String = String.Join(vbCrLf, exportLines)
            ' The table name becomes the suggested file name in the save dialog.
            WriteData(dataTable.TableName, data)

        End Sub

        ''' <summary>
        ''' The column's DataType in search.DefaultResultFieldHeaders chooses the formatting;
        ''' columns without an entry there are written as plain text.
        ''' </summary>
        Public Overloads Sub Export(search As Search) Implements IExportAdapter.Export
            Dim exportLines As New List(Of String)
            Dim line As List(Of String)
            Dim field As String
            Dim date1 As Date

            If search Is Nothing Then Throw New NoRecordsException
            If search.Result Is Nothing Then Throw New NoRecordsException
            If search.Result.Rows.Count = 0 Then Throw New NoRecordsException

            If AddHeaderLine Then
                line = New List(Of String)
                For Each col As DataColumn In search.Result.Columns
                    line.Add(FormatField(col.ColumnName))
                Next
                exportLines.Add(String.Join(Separator, line))
            End If

            For Each row As DataRow In search.Result.Rows
                line = New List(Of String)
                For Each col As DataColumn In search.Result.Columns
                    ' DBNull skips FormatField entirely, so an empty value stays unenclosed even
                    ' when EncloseAllFields is True.
                    If row(col.ColumnName) Is DBNull.Value Then
                        field = ""
                    ElseIf search.DefaultResultFieldHeaders.ContainsKey(col.ColumnName) Then
                        Select Case search.DefaultResultFieldHeaders(col.ColumnName).DataType
                            Case DataType.DateData
                                ' ToShortDateString uses the current culture, so the same date can
                                ' be written differently on machines with different regional
                                ' settings.
                                field = CDate(row(col.ColumnName)).ToShortDateString()
                                field = FormatField(field, True)
                            Case DataType.DateTimeData
                                date1 = CDate(row(col.ColumnName))
                                ' Example: a value of 5 March, 14:30 becomes the culture's short
                                ' date, a space, then its short time; the time part is kept,
                                ' unlike the DateData case.
                                field = date1.ToShortDateString & " " & date1.ToShortTimeString
                                field = FormatField(field, True)
                            ' These types are marked numeric-or-date, so EncloseNumericAndDate can
                            ' enclose them; their text still comes from ToString.
                            Case DataType.IntegerData, DataType.DecimalData, DataType.TimeData
                                field = row(col.ColumnName).ToString
                                field = FormatField(field, True)
                            Case DataType.ImagePathData
                                ' Example: "c:\img\a.png|Front view" becomes "c:\img\a.png". A
                                ' value without "|" is kept whole, because Split then returns a
                                ' single element.
                                field = row(col.ColumnName).ToString.Split("|".ToCharArray)(0) 'only export the imagepath, not the description
                                field = FormatField(field)
                            Case Else
                                field = row(col.ColumnName).ToString
                                field = FormatField(field)
                        End Select
                    Else
                        field = row(col.ColumnName).ToString
                        field = FormatField(field)
                    End If

                    line.Add(field)
                Next

                exportLines.Add(String.Join(Separator, line))
            Next

            Dim data As String = String.Join(vbCrLf, exportLines)
            ' The header of the search's AccessModelNode becomes the suggested file name.
            WriteData(search.AccessModelNode.Header, data)

        End Sub

        ''' <summary>
        ''' Formats the field for export.
        ''' </summary>
        ''' <remarks></remarks>
        Private Function FormatField(field As String, Optional isNumericOrDate As Boolean = False) As String

            ' Example with the defaults (tab separator, double-quote delimiter): say "hi" first
            ' becomes say ""hi"". It is then enclosed, because the original contains the
            ' delimiter, giving "say ""hi""".
            Dim formattedField As String = field

            If EscapeDoubleQuotes Then
                formattedField = formattedField.Replace("""", """""")
            End If

            ' enclose field between the delimiters if user explicitly wants to enclose all fields
            If EncloseAllFields Then
                ' Example: with EncloseAllFields, abc becomes "abc", even though it has no special
                ' characters.
                formattedField = Delimiter & formattedField & Delimiter
            ElseIf field.Contains(Delimiter) OrElse field.Contains(Separator) OrElse field.Contains(vbCr) OrElse field.Contains(vbLf) OrElse (isNumericOrDate AndAlso EncloseNumericAndDate) Then
                formattedField = Delimiter & formattedField & Delimiter
            End If

            Return formattedField

        End Function

        Private Sub WriteData(defaultFileName As String, data As String)
            Dim fileName As String = GetFileName(defaultFileName)
            ' GetFileName returns an empty string when the dialog is cancelled; nothing is then
            ' written or opened and lastExportDirectory keeps its old value.
            If fileName <> "" Then
                ' An existing file at that path is overwritten.
                IO.File.WriteAllText(fileName, data)
                lastExportDirectory = IO.Path.GetDirectoryName(fileName)
                If OpenInDefaultApp Then OpenCSV(fileName)
            End If
        End Sub

        ''' <summary>
        ''' Held only in memory for this adapter instance and not serialized, so the remembered
        ''' folder is lost when the instance is recreated.
        ''' </summary>
        Private lastExportDirectory As String

        ''' <summary>
        ''' Shows a save file dialog.
        ''' </summary>
        ''' <param name="defaultFileName">default file name.</param>
        ''' <returns>Returns the file name if selected, otherwise an empty string.</returns>
        Private Function GetFileName(defaultFileName As String) As String
            Dim properties As New FileDialogProperties
            properties.Filter = "CSV-File (*.csv)|*.csv"
            properties.Title = "Export to CSV"

            properties.DefaultFileName = defaultFileName

            ' The first dialog of an instance uses the dialog's own default folder; later ones
            ' start where the last file was saved.
            If lastExportDirectory <> "" Then properties.InitialDirectory = lastExportDirectory

            Return FileDialogView.ShowSaveDialog(properties)
        End Function

        Private Sub OpenCSV(fileName As String)
            ' The file path, not an executable, is passed to Process.Start, which relies on it
            ' resolving to the application associated with .csv files.
            Process.Start(fileName)
        End Sub
    End Class

    ''' <summary>
    ''' Thrown by the export overloads when there is nothing to export: a null input, or no rows in
    ''' it.
    ''' </summary>
    Public Class NoRecordsException : Inherits GALNOTIA.Exceptions.StandardException

        Public Sub New()

            MyBase.New("Export does not contain any records.")

        End Sub

    End Class

End Namespace
