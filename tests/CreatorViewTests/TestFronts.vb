Imports System.Collections.ObjectModel
Imports GALNOTIA.Dialogs

''' <summary>
''' The dialog fronts the Creator registers at its start, for the tests: they answer as Confirm,
''' FileName and DeleteAnswer say and keep what they were shown. A message carrying an exception is
''' thrown again, so a job that fails inside a command fails its test, unless ExpectErrors is set.
''' </summary>
Public Class TestFronts
    Implements IMessageWindow, IFileDialog, IDBCreationOptionsDialog, IDBReportDialog, IDeleteDBObjectDialog

    ''' <summary>
    ''' Answer for YesNo, YesNoCancel and OkCancel messages: True gives Yes or Ok, False gives No or
    ''' Cancel.
    ''' </summary>
    Public Shared Confirm As Boolean
    ''' <summary>
    ''' When set, a message carrying an exception is answered instead of thrown.
    ''' </summary>
    Public Shared ExpectErrors As Boolean
    ''' <summary>
    ''' Returned by both the save and the open dialog, so an export and a following import use the
    ''' same file.
    ''' </summary>
    Public Shared FileName As String
    Public Shared LastReport As DBReport
    ''' <summary>
    ''' What ShowDelete returns. Register does not reset it, so each test sets it before a delete.
    ''' </summary>
    Public Shared DeleteAnswer As DeleteDBObjectDialogResult
    Public Shared LastDeleteData As DeleteDBObjectData
    ''' <summary>
    ''' Shared, so the system tables are created once per test run even though Register runs for
    ''' every test instance.
    ''' </summary>
    Private Shared systemTablesCreated As Boolean

    ''' <summary>Registers the fronts on the test DB; the system tables are created once.</summary>
    Public Shared Sub Register()
        ' Defaults are restored at each registration because the fields are shared and a previous
        ' test may have changed them.
        Confirm = True
        ExpectErrors = False
        LastReport = Nothing
        ' Registering this type for each dialog kind routes the tested code's dialogs to the
        ' methods below.
        MessageView.ImplementationTypeWindow = GetType(TestFronts)
        FileDialogView.ImplementationType = GetType(TestFronts)
        DBCreationOptionsView.ImplementationType = GetType(TestFronts)
        DBReportView.ImplementationType = GetType(TestFronts)
        DeleteDBObjectDialogView.ImplementationType = GetType(TestFronts)
        ' The test DB must be in place before the system tables are created on it.
        TestDB.UseTestDB()
        If Not systemTablesCreated Then
            Call New DataModelView(M4App.AppModelDataNode.AppDataModel).CreateDBObjects()
            systemTablesCreated = True
        End If
    End Sub

    Public Shared Sub DropTables(ParamArray tableNames As String())
        For Each tableName In tableNames
            ' Checks existence first, so names of tables not yet created can be passed.
            If M4App.DBAdapter.TableExists(tableName) Then M4App.DBAdapter.DropTable(tableName)
        Next
    End Sub

    Public Function Show(messageData As MessageData) As MessageResult Implements IMessageWindow.Show
        ' The exception is wrapped with the message text, so a failing test reports both.
        If messageData.Exception IsNot Nothing AndAlso Not ExpectErrors Then Throw New Exception(messageData.Message, messageData.Exception)
        ' Any other button set, plain Ok included, gets Ok.
        Select Case messageData.DisplayButtons
            Case MessageButtons.YesNo, MessageButtons.YesNoCancel
                Return If(Confirm, MessageResult.Yes, MessageResult.No)
            Case MessageButtons.OkCancel
                Return If(Confirm, MessageResult.Ok, MessageResult.Cancel)
        End Select
        Return MessageResult.Ok
    End Function

    Public Function ShowSaveDialog(properties As FileDialogProperties) As String Implements IFileDialog.ShowSaveDialog
        Return FileName
    End Function

    Public Function ShowOpenDialog(properties As FileDialogProperties) As String Implements IFileDialog.ShowOpenDialog
        Return FileName
    End Function

    Public Function ShowOptions() As DBCreationOptions Implements IDBCreationOptionsDialog.ShowDialog
        Return New DBCreationOptions
    End Function

    Public Sub ShowReport(report As DBReport) Implements IDBReportDialog.ShowDialog
        ' Only the last report is kept; each run overwrites it.
        LastReport = report
    End Sub
    Public Property Header As String Implements IDBReportDialog.Header
    Public Property Report As DBReport Implements IDBReportDialog.Report

    Public Function ShowDelete(deleteData As DeleteDBObjectData) As DeleteDBObjectDialogResult Implements IDeleteDBObjectDialog.ShowDialog
        ' Records what was offered for deletion. The returned answer decides whether the object is
        ' kept or dropped.
        LastDeleteData = deleteData
        Return DeleteAnswer
    End Function
    Public Property DeleteDBObjectData As DeleteDBObjectData Implements IDeleteDBObjectDialog.DeleteDBObjectData
    ''' <summary>
    ''' The remaining interface members carry no logic and keep their default values.
    ''' </summary>
    Public ReadOnly Property HasAttachedItems As Boolean Implements IDeleteDBObjectDialog.HasAttachedItems
    Public ReadOnly Property AttachedItems As String Implements IDeleteDBObjectDialog.AttachedItems
    Public ReadOnly Property DeleteItems As String Implements IDeleteDBObjectDialog.DeleteItems
    Public ReadOnly Property DialogHeader As String Implements IDeleteDBObjectDialog.DialogHeader
    Public ReadOnly Property ObjectsToDeleteGroupHeader As String Implements IDeleteDBObjectDialog.ObjectsToDeleteGroupHeader
    Public ReadOnly Property DropHeader As String Implements IDeleteDBObjectDialog.DropHeader
    Public ReadOnly Property RemoveOnlyHeader As String Implements IDeleteDBObjectDialog.RemoveOnlyHeader
    Public ReadOnly Property WarningMessage As String Implements IDeleteDBObjectDialog.WarningMessage
    Public ReadOnly Property ToDeleteItems As String Implements IDeleteDBObjectDialog.ToDeleteItems
    Public Property DropDBObject As Boolean Implements IDeleteDBObjectDialog.DropDBObject
End Class

''' <summary>The page host: keeps the menus a page adds and runs one by its title.</summary>
Public Class TestComponent
    Implements IComponent

    Public Property AppModel As AppModel Implements IComponent.AppModel
    Public Property ComponentDefinition As ComponentDefinition Implements IComponent.ComponentDefinition
    Public ReadOnly Property Control As Object Implements IComponent.Control
    Public ReadOnly Property MenuItems As New ObservableCollection(Of MenuData) Implements IComponent.MenuItems

    ''' <summary>
    ''' Leaves cancel untouched, so closing is never stopped.
    ''' </summary>
    Public Sub OnClosing(ByRef cancel As Boolean) Implements IComponent.OnClosing
    End Sub

    Public Sub Run(title As String)
        ' Menus are flattened and the item is found by exact title. Single throws when no item or
        ' more than one has the title, which fails the test.
        MenuItems.SelectMany(Function(menu) menu).Single(Function(item) item.Title = title).RaiseCommand(Nothing)
    End Sub
End Class
