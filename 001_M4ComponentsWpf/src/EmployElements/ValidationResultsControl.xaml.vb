Imports System.Windows

Namespace EmployElements

Partial Public Class ValidationResultsControl

End Class

End Namespace
