Imports GALNOTIA.ApplicationModel
Imports M4View.Common
Imports M4View.Messaging

''' <summary>
''' Tree node of a data model. Items holds only the root node views, in model order, so that
''' DataRootNodeView.OnMoved can apply the tree's indices to DataModel.DataRootNodes.
''' </summary>
Public Class DataModelView
    Inherits AppModelNodeView

    Public Sub New(dataModel As DataModel)
        MyBase.New(dataModel)
        Me.DataModel = dataModel
        For Each rootNode In dataModel.DataRootNodes
            AddRootNodeView(rootNode)
        Next
        _AddRootNodeCommand = New CommandView(AddressOf OnAddRootNodeCommand)
        _AddRootNodeCommand.Header = "Add Root Node"
    End Sub

    Public Property DataModel As DataModel

    Public ReadOnly Property DataRootNodeViews As New List(Of DataRootNodeView)

    Private Sub AddRootNodeView(rootNode As DataRootNode)
        Dim view As New DataRootNodeView(rootNode)
        DataRootNodeViews.Add(view)
        Items.Add(view)
    End Sub

    Public ReadOnly Property AddRootNodeCommand As CommandView
    Private Sub OnAddRootNodeCommand(parameter As Object)
        Try
            AddRootNodeView(DataModel.AddNewRootNode())
        Catch ex As Exception
            MessageView.Show("Exception in DataModelView.OnAddRootNodeCommand:" & vbNewLine & ex.Message, ex)
        End Try
    End Sub

#Region "Database related methods"

    ''' <summary>
    ''' Asks for the options, creates the objects of every node, parents before children, and shows
    ''' the report of the run. A cancelled options dialog changes nothing.
    ''' </summary>
    Public Sub CreateDBObjects()
        Dim options As DBCreationOptions = DBCreationOptionsView.ShowDialog()
        If options Is Nothing Then Return
        Dim timeStart As Date = Now
        For Each nodeView In DataRootNodeViews
            nodeView.CreateDBObjects(options)
        Next
        DBReportView.ShowDialog(DBReport.GetReport(DataModel, timeStart, Now, DBReportType.Creation))
    End Sub

    Public Sub VerifyDBObjects()
        Dim timeStart As Date = Now
        For Each nodeView In DataRootNodeViews
            nodeView.VerifyDBObjects()
        Next
        DBReportView.ShowDialog(DBReport.GetReport(DataModel, timeStart, Now, DBReportType.Verification))
    End Sub

#End Region

End Class
