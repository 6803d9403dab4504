''' <summary>
''' Abstracts a dialog that shows a DBReport under a settable header.
''' </summary>
Public Interface IDBReportDialog
    Sub ShowDialog(report As DBReport)
    Property Header As String
    Property Report As DBReport
End Interface
