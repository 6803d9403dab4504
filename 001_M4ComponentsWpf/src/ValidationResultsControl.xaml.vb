Imports System.Windows

''' <summary>
''' Empty class, separate from the ValidationResultsControl in the EmployElements namespace.
''' </summary>
Public Class ValidationResultsControl

End Class

Public Class ValidationResultsPopUp
End Class
