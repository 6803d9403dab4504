Public Class DBReportView

	Public Shared Sub ShowDialog(report As DBReport)

		Instance.ShowDialog(report)

	End Sub

	''' <summary>
	''' Must be set before ShowDialog. Each call creates a new instance of it.
	''' </summary>
	Public Shared Property ImplementationType As Type

	Private Shared Function Instance() As IDBReportDialog
		Return Activator.CreateInstance(ImplementationType)
	End Function

End Class
