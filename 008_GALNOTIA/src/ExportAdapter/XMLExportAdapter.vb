' Writes a Search result, a DataTable or a DataSet to an XML file chosen in a save dialog, using
' the framework's own WriteXml serialization. The Search overload hands its Result to the
' DataTable overload, and both that overload and the DataSet overload share GetFileName.
' GetFileName remembers the folder of the last saved file for the next dialog.
Imports GALNOTIA.EmployModel

Namespace ExportAdapter

    Public Class XMLExportAdapter : Implements IExportAdapter

        Public Sub Export(search As Search) Implements IExportAdapter.Export

            If search Is Nothing Then
                ' Only a null search raises ArgumentNullException; a null or empty Result reaches
                ' the DataTable overload and raises NoRecordsException there.
                Throw New ArgumentNullException("search")
            Else
                Export(search.Result)
            End If
        End Sub

        Public Sub Export(dataSet As DataSet) Implements IExportAdapter.Export

            If dataSet Is Nothing Then Throw New NoRecordsException

            Dim hasRows As Boolean = False
            For Each table As DataTable In dataSet.Tables
                If table.Rows.Count Then
                    hasRows = True
                    Exit For
                End If
            Next
            If Not hasRows Then Throw New NoRecordsException

            Dim fileName As String = GetFileName(dataSet.DataSetName)
            If fileName <> "" Then
                ' The whole DataSet goes into a single file, so tables without rows are included
                ' as long as any table has rows.
                dataSet.WriteXml(fileName)
                lastExportDirectory = IO.Path.GetDirectoryName(fileName)
            End If

        End Sub

        Public Sub Export(dataTable As DataTable) Implements IExportAdapter.Export

            If dataTable Is Nothing Then Throw New NoRecordsException
            If dataTable.Rows.Count = 0 Then Throw New NoRecordsException

            Dim fileName As String = GetFileName(dataTable.TableName)
            If fileName <> "" Then
                ' A cancelled dialog returns an empty string, so nothing is written and the
                ' remembered folder is unchanged.
                dataTable.WriteXml(fileName)
                lastExportDirectory = IO.Path.GetDirectoryName(fileName)
            End If

        End Sub

        Private lastExportDirectory As String

        ''' <summary>
        ''' Shows a save file dialog.
        ''' </summary>
        ''' <param name="defaultFileName">default file name.</param>
        ''' <returns>Returns the file name if selected, otherwise an empty string.</returns>
        Private Function GetFileName(defaultFileName As String) As String
            Dim properties As New Dialogs.FileDialogProperties
            properties.Filter = "XML-File (*.xml)|*.xml"
            properties.Title = "Export to XML"

            properties.DefaultFileName = defaultFileName

            If lastExportDirectory <> "" Then properties.InitialDirectory = lastExportDirectory

            Return Dialogs.FileDialogView.ShowSaveDialog(properties)
        End Function

    End Class

End Namespace
