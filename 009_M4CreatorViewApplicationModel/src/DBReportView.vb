' Data classes for a database report, plus a static dialog launcher. A DBTableReport holds main
' and history status for a table and a list of DBFieldReport entries. Each field report keeps a
' back reference to its table so its header can be prefixed with the table header. The Has
' properties tell a view which parts are present. DBReportView.ShowDialog creates a fresh instance
' of ImplementationType on every call and passes the report to it. ImplementationType must
' therefore be set beforehand to a type implementing IDBReportDialog.
Imports GALNOTIA.ApplicationModel

Public Class DBTableReport

    Public Property TableHeader As String

    Public Property TableName As String

    Public Property StatusMain As DBStatusData

    Public Property StatusHistory As DBStatusData

    Public Property FieldReports As New List(Of DBFieldReport)

    Public ReadOnly Property Header As String
        Get
            ' Example: header "Customer" with table name "Customer" gives "Customer"; with table
            ' name "tblCust" it gives "Customer (tblCust)".
            If TableHeader = TableName Then
                Return TableHeader
            Else
                Return TableHeader & " (" & TableName & ")"
            End If
        End Get
    End Property

    Public ReadOnly Property HasStatusMain As Boolean
        Get
            If StatusMain Is Nothing Then Return False Else Return True
        End Get
    End Property

    Public ReadOnly Property HasStatusHistory As Boolean
        Get
            If StatusHistory Is Nothing Then Return False Else Return True
        End Get
    End Property

    Public ReadOnly Property HasFieldReports As Boolean
        Get
            ' FieldReports is initialised inline, so Count is safe to read unless the list is
            ' replaced with Nothing.
            If FieldReports.Count = 0 Then Return False Else Return True
        End Get
    End Property

    Public ReadOnly Property HasContent As Boolean
        Get
            ' A table counts as having content when any one of main status, history status or
            ' field reports is present.
            If HasStatusMain _
                OrElse HasStatusHistory _
                OrElse HasFieldReports Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

End Class

Public Class DBFieldReport
    Public Sub New(tableReport As DBTableReport)
        Me.TableReport = tableReport
    End Sub

    Public Property TableReport As DBTableReport

    Public Property FieldHeader As String

    Public Property ColumnName As String

    Public Property StatusMain As DBStatusData

    Public Property StatusHistory As DBStatusData

    Public ReadOnly Property Header As String
        Get
            If FieldHeader = ColumnName Then
                ' TableReport must be set, since it is dereferenced here. Example: table "Orders",
                ' field "Date", column "Date" gives "Orders - Date"; column "OrdDate" gives
                ' "Orders - Date (OrdDate)".
                Return TableReport.TableHeader & " - " & FieldHeader
            Else
                Return TableReport.TableHeader & " - " & FieldHeader & " (" & ColumnName & ")"
            End If
        End Get
    End Property

    Public ReadOnly Property HasStatusMain As Boolean
        Get
            If StatusMain Is Nothing Then Return False Else Return True
        End Get
    End Property

    Public ReadOnly Property HasStatusHistory As Boolean
        Get
            If StatusHistory Is Nothing Then Return False Else Return True
        End Get
    End Property

    Public ReadOnly Property HasContent As Boolean
        Get
            If HasStatusMain _
                OrElse HasStatusHistory Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

End Class

Public Class DBReportView

	Public Shared Sub ShowDialog(report As DBReport)

		Instance.ShowDialog(report)

	End Sub

	Public Shared Property ImplementationType As Type

	Private Shared Function Instance() As IDBReportDialog
		' Activator needs a public parameterless constructor and throws if ImplementationType is
		' Nothing. The Object it returns is converted to IDBReportDialog at run time, so a type
		' not implementing that interface fails here.
		Return Activator.CreateInstance(ImplementationType)
	End Function

End Class
