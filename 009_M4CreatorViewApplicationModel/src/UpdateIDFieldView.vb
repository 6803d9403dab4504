Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.DataAdapter
Imports GALNOTIA.DBInterface
Imports M4View.Messaging

''' <summary>
''' Fills an ID field that was edited outside M4, and creates the triggers that keep it filled.
''' The dialog front is created from ImplementationType on each call.
''' </summary>
Public Class UpdateIDFieldView

    Public Shared Property ImplementationType As Type

    Public Shared Sub ShowDialog(idField As IDDataField)
        Dim dialog As IUpdateIDFieldDialog = Activator.CreateInstance(ImplementationType)
        dialog.ShowDialog(New UpdateIDFieldView(idField))
    End Sub

    Public Sub New(idDataField As IDDataField)
        Me.IDDataField = idDataField
    End Sub

    Public ReadOnly Property IDDataField As IDDataField

    ''' <summary>
    ''' Sets the null ID values from the foreign table. Keys that match more than one foreign row
    ''' would give an arbitrary ID, so then nothing is updated.
    ''' </summary>
    Public Sub UpdateField()
        If DBObjectsAdapter.GetMultipleResultsForUpdateIDField(IDDataField).Rows.Count > 0 Then
            MessageView.Show("Keys match more than one row of " & IDDataField.ForeignNode.TableName & ". No values were updated.", MessageSeverity.Warning)
            Return
        End If
        Dim adapter As IDBAdapter = IDDataField.ParentNode.DBAdapter
        Dim count As Integer = adapter.Execute(adapter.GetNonM4IDFieldUpdate(IDDataField))
        MessageView.Show(count.ToString(GALNOTIA.M4App.InvariantCulture) & " ID values were updated.")
    End Sub

    ''' <summary>
    ''' Replaces the insert and update triggers of the field.
    ''' </summary>
    Public Sub CreateTrigger()
        Dim adapter As IDBAdapter = IDDataField.ParentNode.DBAdapter
        Dim tableName As String = IDDataField.ParentNode.TableName
        For Each type As TriggerType In {TriggerType.Insert, TriggerType.Update}
            Dim triggerName As String = IDDataField.GetIdentifier(IdentifierType.Trigger, False) & type.ToString.Substring(0, 1)
            If adapter.TriggerExists(tableName, triggerName) Then adapter.DropTrigger(tableName, triggerName)
            adapter.Execute(adapter.GetNonM4IDFieldTrigger(IDDataField, triggerName, type))
        Next
        MessageView.Show("Triggers created.")
    End Sub

End Class
