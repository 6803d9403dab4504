' Wraps one DataField for the app-model tree and manages its database column: creating or altering
' it, verifying it, filling null values and deleting it. Create and verify each run for the main
' table and, when the parent node writes history, again for the history table. They store the
' outcome in StatusMain or StatusHistory, and SetImageKey then rebuilds the icon from those
' statuses. Creation handles the column first, then the index, then the foreign key (ID fields on
' the main table only). An Aborted column stops the index and foreign-key steps. Deletion has two
' phases: OnDelete gathers the attached access and selection field views and asks the user, then
' Delete removes those views and takes the field out of the model.
Imports System.ComponentModel
Imports GALNOTIA
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.DataAdapter
Imports M4View.Common
Imports M4View.Messaging
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes

Public Class DataFieldView
   Inherits AppModelItemView

   ''' <summary>
   ''' The view keeps the same field as its base item and as DataField. All three commands are built
   ''' here. The header of the update command depends on the kind of field.
   ''' </summary>
   Public Sub New(ByVal dataField As DataField)
      MyBase.New(dataField)

      Me.DataField = dataField
      ' SetImageKey reads DataField.ParentNode, so DataField must be assigned first, and the field
      ' must already have a parent node when the view is built.
      SetImageKey()
      ' Only the node's own fields move: OnMoved reorders Fields, which holds no ID or standard
      ' field.
      _CanMove = Not TypeOf dataField Is IDDataField AndAlso Not TypeOf dataField Is StandardDataField

      _CreateDBObjectsCommand = New CommandView(AddressOf OnCreateDBObjectsCommand)
      _CreateDBObjectsCommand.Header = "Create Database Column"

      _VerifyDBObjectsCommand = New CommandView(AddressOf OnVerifyDBObjectsCommand)
      _VerifyDBObjectsCommand.Header = "Verify Database Column"

      _UpdateColumnCommand = New CommandView(AddressOf OnUpdateColumn)

      ' ID fields open an edit dialog through UpdateIDField, and ordinary fields fill nulls with
      ' their default. Standard fields hide the command, because UpdateColumn throws for them.
      If TypeOf dataField Is IDDataField Then
         _UpdateColumnCommand.Header = "Update ID Field Edited Outside Of M4 Back Office..."
      ElseIf TypeOf dataField Is StandardDataField Then
         _UpdateColumnCommand.IsVisible = False
      Else
         _UpdateColumnCommand.Header = "Update Null Values With DefaultValue"
      End If

   End Sub

   ''' <summary>
   ''' Passes the tree move straight to the model collection, so both indexes must be positions in
   ''' ParentNode.Fields.
   ''' </summary>
   Public Overrides Sub OnMoved(ByVal oldIndex As Integer, ByVal newIndex As Integer)
      DataField.ParentNode.Fields.Move(oldIndex, newIndex)
   End Sub

   <Browsable(True), Category("DataFieldView"), ExpandableObject()>
   Public Property DataField As DataField

   ''' <summary>
   ''' A non-empty Title wins; otherwise the column name is shown. For example, Title "" and
   ''' ColumnName "CUST_NO" gives "CUST_NO". A Nothing Title also falls back, because VB compares
   ''' Nothing equal to "".
   ''' </summary>
   Public Overrides ReadOnly Property Header As String
      Get
         If DataField.Title <> "" Then
            Return DataField.Title
         End If
         Return DataField.ColumnName
      End Get
   End Property

   ''' <summary>
   ''' A change to either status refreshes the icon. A ColumnName change is passed on as a Header
   ''' change, because Header can fall back to the column name.
   ''' </summary>
   Protected Overrides Sub OnItemPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
      MyBase.OnItemPropertyChanged(sender, e)

      If e Is Nothing Then Throw New ArgumentNullException("e")

      Select Case e.PropertyName
         Case "StatusMain", "StatusHistory"
            SetImageKey()
         Case "ColumnName"
            RaisePropertyChanged("Header")
      End Select

   End Sub

   ''' <summary>
   ''' The history flag is passed so the icon only takes the history status into account when the
   ''' node keeps a history table.
   ''' </summary>
   Private Sub SetImageKey()
      ImageKey = DataViewFunctions.GetImageKey(DataField, DataField.ParentNode.WriteHistory)
   End Sub

   Public ReadOnly Property CreateDBObjectsCommand As CommandView
   ''' <summary>
   ''' Any failure during creation becomes a message box and is not passed back to the command.
   ''' </summary>
   Private Sub OnCreateDBObjectsCommand(ByVal parameter As Object)
      Try
         CreateDBObjects()
      Catch ex As Exception
         MessageView.Show("Exception in DataFieldView.OnCreateDBObjectsCommand:" & vbNewLine & ex.Message, ex)
      End Try
   End Sub
   ''' <summary>
   ''' A Nothing result from the options dialog means the user cancelled, and nothing is touched.
   ''' The start time and Now bound the report to objects changed during this run. An empty report
   ''' gives a short info message instead of the report dialog.
   ''' </summary>
   Private Sub CreateDBObjects()
      Dim results = New List(Of String)
      Dim dialogOptions As DBCreationOptions = DBCreationOptionsView.ShowDialog()
      If dialogOptions IsNot Nothing Then
         Dim timeStart As Date = Now
         CreateColumnObjects(dialogOptions)
         Dim report As DBReport = DBReport.GetReport(DataField, timeStart, Now, DBReportType.Creation)
         If report.TableReports.Count = 0 Then
            MessageView.Show("No database objects have been created or modified." &
                             vbNewLine & "No invalid objects have been found.", MessageSeverity.Info)
         Else
            DBReportView.ShowDialog(report)
         End If
      End If
   End Sub
   ''' <summary>
   ''' Runs creation for the main table, then for the history table, and turns each CreationAction
   ''' into a DBStatus. Each table has its own Try, so an exception on the main table is recorded as
   ''' Exception status and the history table is still processed. Only a Nothing options argument
   ''' escapes as an exception.
   ''' </summary>
   Public Sub CreateColumnObjects(ByVal options As DBCreationOptions)
      If options Is Nothing Then
         Throw New ArgumentNullException("options")
      End If
      Dim creationResult As CreationData
      Try
         creationResult = CreateColumnObjects(options, False)
         Select Case creationResult.Action
            Case CreationAction.Created
               DataField.StatusMain.SetStatus(DBStatus.Created, creationResult.Message)
               ' A node in the WillBeCreatedWithFirstColumn state gets its table when its first
               ' column is added. A Created result therefore also marks the node as created and
               ' records its table name.
               If DataField.ParentNode.StatusMain.Status = DBStatus.WillBeCreatedWithFirstColumn Then
                  DataField.ParentNode.CreatedTableName = DataField.ParentNode.TableName
                  DataField.ParentNode.StatusMain.SetStatus(DBStatus.Created, "Created with field " & DataField.ColumnName & ".")
               End If
            Case CreationAction.Altered
               DataField.StatusMain.SetStatus(DBStatus.Altered, creationResult.Message)
            Case CreationAction.Aborted
               DataField.StatusMain.SetStatus(DBStatus.CreationAborted, creationResult.Message)
            Case CreationAction.IgnoreDiscrepant
               DataField.StatusMain.SetStatus(DBStatus.NegativeResultIgnored, creationResult.Message)
            Case CreationAction.NotNeeded
               DataField.StatusMain.SetStatus(DBStatus.NotNeeded)
            ' None means the column needed no change. A stored NotNeeded status is left as it is
            ' instead of being replaced by Verified.
            Case CreationAction.None
               If DataField.StatusMain.Status <> DBStatus.NotNeeded Then
                  DataField.StatusMain.SetStatus(DBStatus.Verified)
               End If
         End Select
      Catch ex As Exception
         DataField.StatusMain.SetStatus(DBStatus.Exception, ex.Message)
      End Try

      ' Without history writing, the history status is set to NotNeeded and no database call is
      ' made for it.
      If DataField.ParentNode.WriteHistory Then
         Try
            creationResult = CreateColumnObjects(options, True)
            Select Case creationResult.Action
               Case CreationAction.Created
                  DataField.StatusHistory.SetStatus(DBStatus.Created, creationResult.Message)
                  If DataField.ParentNode.StatusHistory.Status = DBStatus.WillBeCreatedWithFirstColumn Then
                     DataField.ParentNode.CreatedHistoryTableName = DataField.ParentNode.HistoryTableName
                     DataField.ParentNode.StatusHistory.SetStatus(DBStatus.Created, "Created with field " & DataField.ColumnName & ".")
                  End If
               Case CreationAction.Altered
                  DataField.StatusHistory.SetStatus(DBStatus.Altered, creationResult.Message)
               Case CreationAction.Aborted
                  DataField.StatusHistory.SetStatus(DBStatus.CreationAborted, creationResult.Message)
               Case CreationAction.IgnoreDiscrepant
                  DataField.StatusHistory.SetStatus(DBStatus.NegativeResultIgnored, creationResult.Message)
               Case CreationAction.NotNeeded
                  DataField.StatusHistory.SetStatus(DBStatus.NotNeeded)
               Case CreationAction.None
                  If DataField.StatusHistory.Status <> DBStatus.NotNeeded Then
                     DataField.StatusHistory.SetStatus(DBStatus.Verified)
                  End If
            End Select
         Catch ex As Exception
            DataField.StatusHistory.SetStatus(DBStatus.Exception, ex.Message)
         End Try
      Else
         DataField.StatusHistory.SetStatus(DBStatus.NotNeeded)
      End If
      ' The icon is refreshed once, after both statuses are final.
      SetImageKey()
   End Sub
   ''' <summary>
   ''' Handles one table (main or history) and returns the combined action and messages. A standard
   ''' field limited to the other table returns NotNeeded before any database call. An Aborted
   ''' column result returns at once, so no index or key work is done on a column that was not
   ''' settled.
   ''' </summary>
   Private Function CreateColumnObjects(ByVal options As DBCreationOptions, ByVal historyTable As Boolean) As CreationData
      Dim messages = New List(Of String)
      Dim result As New CreationData

      If TypeOf DataField Is StandardDataField Then
         Dim standardField As StandardDataField = DirectCast(DataField, StandardDataField)
         If (standardField.IsMainTableOnly AndAlso historyTable) OrElse
            (standardField.IsHistoryTableOnly AndAlso Not historyTable) Then
            result.SetAction(CreationAction.NotNeeded)
            Return result
         End If
      End If

      CreateColumn(options, historyTable, result)
      If result.Action = CreationAction.Aborted Then
         Return result
      End If

      CreateIndex(DataField, options, historyTable, result)
      If Not historyTable AndAlso TypeOf DataField Is IDDataField Then
         Dim idField As IDDataField = DirectCast(DataField, IDDataField)
         CreateForeignKey(idField, options, result)
      End If

      Return result
   End Function
   ''' <summary>
   ''' Works in three steps: refuse a self-referencing ID field, reconcile a rename against the
   ''' recorded column name, then verify the column and add or alter it.
   ''' </summary>
   Private Sub CreateColumn(ByVal options As DBCreationOptions, ByVal historyTable As Boolean, ByVal creationInfo As CreationData)
      Dim tableName As String = DataField.ParentNode.TableName
      If TypeOf DataField Is IDDataField Then
         Dim idField As IDDataField = DirectCast(DataField, IDDataField)
         ' An ID field whose foreign node is its own node is aborted before any database access.
         If idField.ParentNode Is idField.ForeignNode Then
            creationInfo.SetAction(CreationAction.Aborted)
            creationInfo.Messages.Add("Node and foreign node of ID field are the same.")
            Return
         End If
      End If

      ' createdName is the name recorded for this table when the column was last created or
      ' renamed, and it can differ from the current ColumnName.
      Dim currentName As String = DataField.ColumnName
      Dim createdName As String = DataField.GetCreatedColumnName(historyTable)

      ' If a name is recorded but that column is gone, the local name is blanked so no rename is
      ' tried below. The field's record is also reset through SetCreatedColumnName.
      If createdName <> "" Then
         Dim exists As Boolean = DataField.ParentNode.DBAdapter.ColumnExists(tableName, createdName)
         If Not exists Then
            createdName = ""
            DataField.SetCreatedColumnName(historyTable)
         End If
      End If

      ' Example: recorded "CUST" and current "CUST_NO". If CUST_NO already exists the step aborts.
      ' Otherwise CUST is renamed to CUST_NO, the name is recorded and the action becomes Altered.
      ' Verification below then checks the renamed column.
      If createdName <> "" AndAlso currentName <> createdName Then
         Dim exists As Boolean = DataField.ParentNode.DBAdapter.ColumnExists(tableName, currentName)
         If exists Then
            creationInfo.SetAction(CreationAction.Aborted)
            creationInfo.Messages.Add("Renaming from " & createdName & " to " & currentName & " not possible. Column " & currentName & " already exists.")
            Return
         End If
         DataField.ParentNode.DBAdapter.RenameColumn(New DBInterface.ColumnData(DataField, historyTable))
         DataField.SetCreatedColumnName(historyTable)
         creationInfo.SetAction(CreationAction.Altered)
         creationInfo.Messages.Add("Column was renamed from " & createdName & " to " & currentName & ".")
      End If

      ' The column is verified as currently defined. NotFound adds it. NotPassed goes through
      ' three gates in order: the ignore flag, then the AlterFields option, then null handling.
      Dim column = New DBInterface.ColumnData(DataField, historyTable)
      Dim result As TestResult = DBObjectsAdapter.VerifyColumn(column)

      Select Case result.Result
         Case TestResultType.NotFound
            DBObjectsAdapter.AddColumn(DataField, historyTable)
            DataField.SetCreatedColumnName(historyTable)
            creationInfo.SetAction(CreationAction.Created)
            creationInfo.Messages.Add("Column added.")
         Case TestResultType.NotPassed
            If DataField.IgnoreDiscrepantColumnType Then
               creationInfo.SetAction(CreationAction.IgnoreDiscrepant)
               creationInfo.Messages.Add("Discrepant column type. IgnoreDiscrepantColumnType is true.")
               Return
            End If
            If Not options.AlterFields Then
               creationInfo.SetAction(CreationAction.Aborted)
               creationInfo.Messages.Add("Discrepant column type. Alter column disabled.")
               Return
            End If
            ' A column being made NOT NULL cannot keep null rows, so they are first filled with
            ' the default. If UpdateNullWithDefault reports failure, the alteration is aborted.
            If Not column.IsNullable AndAlso column.HasNullValues Then
               Dim ret As Boolean = DBObjectsAdapter.UpdateNullWithDefault(DataField)
               If ret Then
                  column.HasNullValues = False
                  creationInfo.Messages.Add("Null values updated with default value.")
               Else
                  creationInfo.SetAction(CreationAction.Aborted)
                  creationInfo.Messages.Add("Change to not null not possible. Column has null values and no default is defined.")
                  Return
               End If
            End If
            DBObjectsAdapter.AlterColumn(DataField, historyTable)
            creationInfo.SetAction(CreationAction.Altered)
            creationInfo.Messages.Add("Column altered.")
         Case TestResultType.Passed
            creationInfo.SetAction(CreationAction.None)
            creationInfo.Messages.Add("Column was valid.")
         ' Any other test result is treated as an error. The public CreateColumnObjects catches it
         ' and stores it as Exception status.
         Case Else
            Throw New Exception("DataFieldView.CreateColumn. Unexpected result: " & result.Result.ToString)
      End Select
   End Sub
   ''' <summary>
   ''' The index is verified first, and the configured index type then decides the action. With
   ''' IndexType.None an index that is found is dropped. A string longer than the adapter's
   ''' MaxStringSizeForIndex cannot be indexed, so an existing index is dropped. Example: MaxLength
   ''' 1000 with a limit of 900 gives no index. Otherwise the index is added, altered or left as it
   ''' is.
   ''' </summary>
   Private Sub CreateIndex(ByVal field As DataField, ByVal options As DBCreationOptions, ByVal historyTable As Boolean, ByVal creationInfo As CreationData)
      Dim result As TestResult = DBObjectsAdapter.VerifyIndex(field, historyTable)
      If field.GetDBIndexType(historyTable) = IndexType.None Then
         If result.Result = TestResultType.NotFound Then
            creationInfo.Messages.Add("No index defined.")
         Else
            DBObjectsAdapter.DropIndex(field, historyTable)
            creationInfo.Messages.Add("Index dropped.")
            creationInfo.SetAction(CreationAction.Altered)
         End If
      Else
         ' The cast assumes every StringData field carries StringProperties; any other properties
         ' object makes CType throw.
         If field.DataType = DataType.StringData AndAlso CType(field.DataProperties, StringProperties).MaxLength > field.ParentNode.DBAdapter.MaxStringSizeForIndex Then
            If result.Result = TestResultType.NotFound Then
               creationInfo.Messages.Add("No index applied. Max string size exceeds max index size of " & field.ParentNode.DBAdapter.MaxStringSizeForIndex & ".")
            Else
               DBObjectsAdapter.DropIndex(field, historyTable)
               creationInfo.Messages.Add("Index dropped. Max string size exceeds max index size of " & field.ParentNode.DBAdapter.MaxStringSizeForIndex & ".")
               creationInfo.SetAction(CreationAction.Altered)
            End If
         Else
            Select Case result.Result
               Case TestResultType.NotFound
                  DBObjectsAdapter.AddIndex(field, historyTable)
                  creationInfo.Messages.Add("Index added.")
                  creationInfo.SetAction(CreationAction.Altered)
               Case TestResultType.NotPassed
                  DBObjectsAdapter.AlterIndex(field, historyTable)
                  creationInfo.Messages.Add("Index altered.")
                  creationInfo.SetAction(CreationAction.Altered)
               Case TestResultType.Passed
                  creationInfo.Messages.Add("Index was valid.")
               Case Else
                  Throw New Exception("DataFieldView.CreateIndex. Unexpected result: " & result.Result.ToString)
            End Select
         End If
      End If
   End Sub
   ''' <summary>
   ''' HasForeignKey decides the direction. When a key is required it is added or altered to match.
   ''' When none is required, a key that is found is dropped.
   ''' </summary>
   Private Sub CreateForeignKey(ByVal idField As IDDataField, ByVal options As DBCreationOptions, ByVal creationInfo As CreationData)
      Dim result As TestResult = DBObjectsAdapter.VerifyForeignKey(idField)
      If idField.HasForeignKey Then
         Select Case result.Result
            Case TestResultType.NotFound
               DBObjectsAdapter.AddForeignKey(idField)
               creationInfo.Messages.Add("Foreign key added.")
               creationInfo.SetAction(CreationAction.Altered)
            Case TestResultType.NotPassed
               DBObjectsAdapter.AlterForeignKey(idField)
               creationInfo.Messages.Add("Foreign key altered.")
               creationInfo.SetAction(CreationAction.Altered)
            Case TestResultType.Passed
               creationInfo.Messages.Add("Foreign key was valid.")
            Case Else
               Throw New Exception("DataFieldView.CreateForeignKey. Unexpected result: " & result.Result.ToString)
         End Select
      Else
         If result.Result = TestResultType.NotFound Then
            creationInfo.Messages.Add("No foreign key required.")
         Else
            DBObjectsAdapter.DropForeignKey(idField)
            creationInfo.Messages.Add("Foreign key dropped.")
            creationInfo.SetAction(CreationAction.Altered)
         End If
      End If
   End Sub

   Public ReadOnly Property VerifyDBObjectsCommand As CommandView
   Private Sub OnVerifyDBObjectsCommand(ByVal parameter As Object)
      Try
         VerifyDBObjects()
      Catch ex As Exception
         MessageView.Show("Exception in DataFieldView.OnVerifyDBObjectsCommand:" & vbNewLine & ex.Message, ex)
      End Try
   End Sub
   ''' <summary>
   ''' Like creation, the report covers the objects touched between timeStart and Now. An empty
   ''' report means nothing invalid was found.
   ''' </summary>
   Private Sub VerifyDBObjects()
      Dim timeStart As Date = Now
      VerifyColumnObjects()
      Dim report As DBReport = DBReport.GetReport(DataField, timeStart, Now, DBReportType.Verification)
      If report.TableReports.Count = 0 Then
         MessageView.Show("No invalid objects have been found.", MessageSeverity.Info)
      Else
         DBReportView.ShowDialog(report)
      End If
   End Sub
   ''' <summary>
   ''' Checks the main table, then the history table, then refreshes the icon. Each table records
   ''' its own exceptions as Exception status with the prefix "Exception: ".
   ''' </summary>
   Public Sub VerifyColumnObjects()
      VerifyColumnObjectsMain()
      VerifyColumnObjectsHistory()
      SetImageKey()
   End Sub
   Private Sub VerifyColumnObjectsMain()
      Try
         VerifyColumnObjects(DataField.StatusMain, False)
      Catch ex As Exception
         DataField.StatusMain.SetStatus(DBStatus.Exception, "Exception: " & ex.Message)
      End Try
   End Sub
   Private Sub VerifyColumnObjectsHistory()
      ' History verification is skipped when the node writes no history, and the status becomes
      ' NotNeeded.
      If DataField.ParentNode.WriteHistory Then
         Try
            VerifyColumnObjects(DataField.StatusHistory, True)
         Catch ex As Exception
            DataField.StatusHistory.SetStatus(DBStatus.Exception, "Exception: " & ex.Message)
         End Try
      Else
         DataField.StatusHistory.SetStatus(DBStatus.NotNeeded)
      End If
   End Sub
   ''' <summary>
   ''' Runs the same checks as creation but changes nothing in the database. abnormality leads to
   ''' Refuted and outranks discrepancy. discrepancy (an ignored column-type mismatch) alone leads
   ''' to NegativeResultIgnored, and otherwise the status is Verified. Example: an ignored type
   ''' mismatch plus a missing index gives Refuted. All messages are joined with line breaks and
   ''' stored as the status message.
   ''' </summary>
   Private Sub VerifyColumnObjects(ByVal statusData As DBStatusData, ByVal historyTable As Boolean)
      Dim messages = New List(Of String)
      Dim discrepancy As Boolean
      Dim abnormality As Boolean

      If statusData Is Nothing Then Throw New ArgumentNullException("dbStatus")

      ' Uses the same table restriction for standard fields as creation, so neither path reports a
      ' missing column on a table the field does not belong to.
      If TypeOf DataField Is StandardDataField Then
         Dim standardField As StandardDataField = DirectCast(DataField, StandardDataField)
         If (standardField.IsMainTableOnly AndAlso historyTable) OrElse
            (standardField.IsHistoryTableOnly AndAlso Not historyTable) Then
            statusData.SetStatus(DBStatus.NotNeeded)
            Return
         End If
      End If

      Dim result As TestResult = DBObjectsAdapter.VerifyColumn(New DBInterface.ColumnData(DataField, historyTable))
      Select Case result.Result
         Case TestResultType.NotFound
            abnormality = True
            messages.Add("Column not found.")
         Case TestResultType.NotPassed
            If DataField.IgnoreDiscrepantColumnType Then
               discrepancy = True
               messages.Add(result.Description)
               messages.Add("IgnoreDiscrepantColumnType is true.")
            Else
               abnormality = True
               messages.Add(result.Description)
            End If
         Case TestResultType.Passed
            messages.Add("Column verified.")
         Case Else
            Throw New Exception("DataFieldView.VerifyColumnObjects. Unexpected result: " & result.Result.ToString)
      End Select

      Dim indexResult As TestResult = DBObjectsAdapter.VerifyIndex(DataField, historyTable)
      If DataField.GetDBIndexType(historyTable) = IndexType.None Then
         If indexResult.Result <> TestResultType.NotFound Then
            abnormality = True
            messages.Add("No index defined, but index was found.")
         End If
      Else
         ' For an oversized string a missing index is expected, so it only adds a message. A found
         ' index counts as abnormal, because creation would drop it.
         If DataField.DataType = DataType.StringData AndAlso CType(DataField.DataProperties, StringProperties).MaxLength > DataField.ParentNode.DBAdapter.MaxStringSizeForIndex Then
            If indexResult.Result = TestResultType.NotFound Then
               messages.Add("Index defined, but max string size exceeds max index size of " & DataField.ParentNode.DBAdapter.MaxStringSizeForIndex & ".")
            Else
               abnormality = True
               messages.Add("Index found, but max string size exceeds max index size of " & DataField.ParentNode.DBAdapter.MaxStringSizeForIndex & ".")
            End If
         Else
            Select Case indexResult.Result
               Case TestResultType.NotFound
                  abnormality = True
                  messages.Add("Index not found.")
               Case TestResultType.NotPassed
                  abnormality = True
                  messages.Add(indexResult.Description)
               Case TestResultType.Passed
                  messages.Add("Index verified.")
               Case Else
                  Throw New Exception("DataFieldView.VerifyColumnObjects. Unexpected result: " & result.Result.ToString)
            End Select
         End If
      End If

      ' The foreign key is only checked for ID fields on the main table, as in creation.
      If Not historyTable AndAlso TypeOf DataField Is IDDataField Then
         Dim idField As IDDataField = DirectCast(DataField, IDDataField)
         Dim fkResult As TestResult = DBObjectsAdapter.VerifyForeignKey(idField)
         If idField.HasForeignKey Then
            Select Case fkResult.Result
               Case TestResultType.NotFound
                  abnormality = True
                  messages.Add("Foreign key not found.")
               Case TestResultType.NotPassed
                  abnormality = True
                  messages.Add(fkResult.Description)
               Case TestResultType.Passed
                  messages.Add("Foreign key verified.")
               Case Else
                  Throw New Exception("DataFieldView.VerifyColumnObjects. Unexpected result: " & result.Result.ToString)
            End Select
         Else
            ' With no key required, finding one is abnormal, matching the drop that creation would
            ' perform.
            If fkResult.Result <> TestResultType.NotFound Then
               abnormality = True
               messages.Add("ForeignKey setting is ""None"", but key was found.")
            End If
         End If
      End If

      If abnormality Then
         statusData.SetStatus(DBStatus.Refuted, String.Join(vbNewLine, messages))
      ElseIf discrepancy Then
         statusData.SetStatus(DBStatus.NegativeResultIgnored, String.Join(vbNewLine, messages))
      Else
         statusData.SetStatus(DBStatus.Verified, String.Join(vbNewLine, messages))
      End If
   End Sub

   Public ReadOnly Property UpdateColumnCommand As CommandView
   Private Sub OnUpdateColumn(ByVal parameter As Object)
      Try
         UpdateColumn()
      Catch ex As Exception
         MessageView.Show("Exception in DataFieldView.OnUpdateColumn:" & vbNewLine & ex.Message, ex)
      End Try
   End Sub
   ''' <summary>
   ''' Existence is checked in the main table under the current ColumnName before either update path
   ''' runs. Standard fields throw here, and their command is hidden in the constructor.
   ''' </summary>
   Private Sub UpdateColumn()
      If Not DataField.ParentNode.DBAdapter.ColumnExists(DataField.ParentNode.TableName, DataField.ColumnName) Then
         MessageView.Show("Column " & DataField.QuotedFullColumnName & " does not exist.", MessageSeverity.Warning)
         Return
      End If
      If TypeOf DataField Is IDDataField Then
         UpdateIDField(DirectCast(DataField, IDDataField))
      ElseIf Not TypeOf DataField Is StandardDataField Then
         UpdateWithDefault()
      Else
         Throw New Exception("DataField " & DataField.ColumnName & " can not be updated.")
      End If
   End Sub
   ''' <summary>
   ''' The default value comes from DefaultValue first. Failing that, a date field whose properties
   ''' use the system date gets the application time. With neither, a warning is shown and nothing
   ''' is updated.
   ''' </summary>
   Private Sub UpdateWithDefault()
      Dim defaultValue As Object
      If DataField.DefaultValue IsNot Nothing Then
         defaultValue = DataField.DefaultValue
      ElseIf TypeOf DataField.DataProperties Is DateProperties AndAlso CType(DataField.DataProperties, DateProperties).SystemDateIsDefaultValue Then
         defaultValue = M4App.AppTime
      Else
         MessageView.Show("No default value defined.", MessageSeverity.Warning)
         Return
      End If
      Dim result As MessageResult = MessageView.Show("Update field " & DataField.ColumnName & " with default value " & defaultValue.ToString & "?", MessageButtons.YesNo, MessageSeverity.Info)
      ' Any answer other than No goes ahead. UpdateNull returns the number of rows changed, and
      ' the message follows that count: 0, 1 or many.
      If result <> MessageResult.No Then
         Dim ret As Integer = DBObjectsAdapter.UpdateNull(DataField, defaultValue)
         Select Case ret
            Case 0
               MessageView.Show("No null values found.")
            Case 1
               MessageView.Show("One null value was updated.")
            Case Else
               MessageView.Show(ret.ToString & " null values were updated.")
         End Select
      End If
   End Sub
   Private Sub UpdateIDField(ByVal idField As IDDataField)
      UpdateIDFieldView.ShowDialog(idField)
   End Sub

   ''' <summary>
   ''' Returning True lets the deletion proceed. As a side effect, OnDelete stores the attached
   ''' views in fields that Delete consumes later. Three cases: no columns and no attachments gives
   ''' a plain Yes/No; attachments but no columns gives a warning Yes/No listing them; existing
   ''' columns open the database delete dialog.
   ''' </summary>
   Protected Overrides Function OnDelete() As Boolean
      Dim lstMessages As New List(Of String)
      Dim message As String = ""
      Dim accessFieldMessage As String
      Dim selectionFieldMessage As String

      ' Both checks use the current ColumnName. The history table is only checked when the node
      ' writes history.
      Dim hasColumn As Boolean = DataField.ParentNode.DBAdapter.ColumnExists(DataField.ParentNode.TableName, DataField.ColumnName)
      Dim hasHistoryColumn As Boolean
      If DataField.ParentNode.WriteHistory Then
         hasHistoryColumn = DataField.ParentNode.DBAdapter.ColumnExists(DataField.ParentNode.HistoryTableName, DataField.ColumnName)
      End If
      ' Without an AppModelView both lists are empty, so a detached view reports no attachments.
      Me.attachedAccessFieldViews = If(AppModelView Is Nothing, New List(Of AccessFieldView), AppModelView.AccessModelView.GetAttachedAccessFieldViews(DataField))
      Me.attachedSelectionFieldViews = GetAttachedSelectionFields()

      If Not hasColumn AndAlso
         Not hasHistoryColumn AndAlso
         Me.attachedAccessFieldViews.Count = 0 AndAlso
         Me.attachedSelectionFieldViews.Count = 0 Then
         Dim result As MessageResult = MessageView.Show("Delete " & Me.Header & "?", MessageButtons.YesNo)
         If result = MessageResult.Yes Then
            Return True
         End If
         Return False
      End If

      If Me.attachedAccessFieldViews.Count = 1 Then
         accessFieldMessage = "The following AccessField is attached to this DataField:"
         Dim accessView As AccessFieldView = Me.attachedAccessFieldViews(0)
         ' An access field that sits directly under the access model node is listed as "Node:
         ' Field". A deeper one gets the model node header in front, as "Model - Node: Field".
         If accessView.AccessField.ParentNode Is accessView.AccessField.ParentNode.AccessModelNode Then
            accessFieldMessage &= vbNewLine & accessView.AccessField.ParentNode.Header & ": " & accessView.Header
         Else
            accessFieldMessage &= vbNewLine & CType(accessView.AccessField.ParentNode.AccessModelNode, AccessNode).Header & " - " &
                                                    accessView.AccessField.ParentNode.Header & ": " &
                                                    accessView.Header
         End If
         accessFieldMessage &= vbNewLine & vbNewLine & "This AccessField will also be deleted."
         lstMessages.Add(accessFieldMessage)
      ElseIf Me.attachedAccessFieldViews.Count > 1 Then
         accessFieldMessage = "The following AccessFields are attached to this DataField:"
         For Each accessView As AccessFieldView In Me.attachedAccessFieldViews
            If accessView.AccessField.ParentNode Is accessView.AccessField.ParentNode.AccessModelNode Then
               accessFieldMessage &= vbNewLine & accessView.AccessField.ParentNode.Header & ": " & accessView.Header
            Else
               accessFieldMessage &= vbNewLine & CType(accessView.AccessField.ParentNode.AccessModelNode, AccessNode).Header & " - " &
                                                       accessView.AccessField.ParentNode.Header & ": " &
                                                       accessView.Header
            End If
         Next
         accessFieldMessage &= vbNewLine & vbNewLine & "These AccessFields will also be deleted."
         lstMessages.Add(accessFieldMessage)
      End If

      ' A single selection field is set off by blank lines. Several are listed one per line as
      ' "List: Field".
      If Me.attachedSelectionFieldViews.Count = 1 Then
         selectionFieldMessage = "The following SelectionField is attached to this DataField:"
         selectionFieldMessage &= vbNewLine & vbNewLine & Me.attachedSelectionFieldViews(0).SelectionField.SelectionList.Header & ": " &
                                            Me.attachedSelectionFieldViews(0).Header
         selectionFieldMessage &= vbNewLine & vbNewLine & "This SelectionField will also be deleted."
         lstMessages.Add(selectionFieldMessage)
      ElseIf Me.attachedSelectionFieldViews.Count > 1 Then
         selectionFieldMessage = "The following SelectionFields are attached to this DataField:"
         For Each selectionView As SelectionFieldView In Me.attachedSelectionFieldViews
            selectionFieldMessage &= vbNewLine & selectionView.SelectionField.SelectionList.Header & ": " &
                                   selectionView.Header
         Next
         selectionFieldMessage &= vbNewLine & vbNewLine & "These SelectionFields will also be deleted."
         lstMessages.Add(selectionFieldMessage)
      End If

      ' With no database column, the attachments and a final question are joined with blank lines
      ' into one warning.
      If Not hasColumn AndAlso Not hasHistoryColumn Then
         lstMessages.Add("Do you want to proceed?")
         message = String.Join(vbNewLine & vbNewLine, lstMessages)
         Dim result As MessageResult = MessageView.Show("Delete " & Me.Header, message, MessageButtons.YesNo, MessageSeverity.Warning)
         If result = MessageResult.Yes Then
            Return True
         End If
         Return False
      End If

      ' Existing columns are listed as "Table.Column" for the main table and, if present, for the
      ' history table. The attachment messages travel along so the dialog can show them.
      Dim deleteData As New DeleteDBObjectData
      deleteData.ObjectType = DeleteDBObjectType.Column
      deleteData.AttachedItems = lstMessages
      If hasColumn Then
         deleteData.ObjectsToDelete.Add(DataField.ParentNode.TableName & "." & DataField.ColumnName)
      End If
      If hasHistoryColumn Then
         deleteData.ObjectsToDelete.Add(DataField.ParentNode.HistoryTableName & "." & DataField.ColumnName)
      End If

      Dim dialogResult As DeleteDBObjectDialogResult = DeleteDBObjectDialogView.ShowDialog(deleteData)

      ' DeleteAndDrop drops the existing columns and removes the field. DeleteOnly removes the field
      ' from the model but keeps the columns. Any other result cancels the deletion.
      If dialogResult = DeleteDBObjectDialogResult.DeleteAndDrop Then
         If hasColumn Then
            DBObjectsAdapter.DropColumn(DataField, False)
         End If
         If hasHistoryColumn Then
            DBObjectsAdapter.DropColumn(DataField, True)
         End If
         Return True
      ElseIf dialogResult = DeleteDBObjectDialogResult.DeleteOnly Then
         Return True
      End If

      Return False
   End Function
   ''' <summary>
   ''' Scans every selection list for field views whose DataField is this exact instance. This is
   ''' reference equality, not name equality.
   ''' </summary>
   Private Function GetAttachedSelectionFields() As List(Of SelectionFieldView)
      Dim list As New List(Of SelectionFieldView)
      If AppModelView Is Nothing Then Return list
      For Each selectionListEntry As SelectionListView In AppModelView.SelectionModelView.SelectionListViews
         For Each selectionView As SelectionFieldView In selectionListEntry.SelectionFieldViews
            If selectionView.SelectionField.DataField Is DataField Then
               list.Add(selectionView)
            End If
         Next
      Next
      Return list
   End Function
   ''' <summary>
   ''' Deletes the attached views captured by OnDelete and clears the lists so a second call repeats
   ''' nothing. It then removes the field's ID and detaches the field from the collection its
   ''' container view owns: Fields for ordinary fields, IDFields for ID fields. Under any other
   ''' container only the ID is removed before DeleteItem runs.
   ''' </summary>
   Public Overrides Sub Delete()
      If attachedAccessFieldViews IsNot Nothing Then
         For Each accessView As AccessFieldView In attachedAccessFieldViews
            accessView.Delete()
         Next
         attachedAccessFieldViews = Nothing
      End If

      If attachedSelectionFieldViews IsNot Nothing Then
         For Each selectionView As SelectionFieldView In attachedSelectionFieldViews
            selectionView.Delete()
         Next
         attachedSelectionFieldViews = Nothing
      End If

      DataField.AppModel.DataModel.FieldIDs.RemoveFieldID(DataField.FullFieldName)

      If TypeOf Node Is DataFieldsView Then
         Dim fieldsView As DataFieldsView = CType(Node, DataFieldsView)
         fieldsView.DataNode.Fields.Remove(DataField)
         fieldsView.DataFieldViews.Remove(Me)
      ElseIf TypeOf Node Is IDDataFieldsView Then
         Dim idFieldsView As IDDataFieldsView = CType(Node, IDDataFieldsView)
         idFieldsView.DataNode.IDFields.Remove(DirectCast(DataField, IDDataField))
         idFieldsView.DataFieldViews.Remove(Me)
      End If

      DeleteItem()
   End Sub
   ''' <summary>
   ''' Filled by OnDelete and consumed and cleared by Delete. While they are Nothing, Delete removes
   ''' no attached views.
   ''' </summary>
   Dim attachedAccessFieldViews As List(Of AccessFieldView)
   Dim attachedSelectionFieldViews As List(Of SelectionFieldView)
End Class
