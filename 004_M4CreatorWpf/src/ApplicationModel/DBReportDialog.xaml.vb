' Modal WPF window that shows a database creation or verification report and can copy it to the
' clipboard as plain text. ShowDialog stores the report and picks the header text from the report
' type. It then makes the window its own data context, so bindings read Header and Report, and
' blocks until the window closes. The copy handler flattens the report into lines and shows any
' exception in a message window.
Imports System.Windows
Imports System.Windows.Input
Imports M4CreatorView
Imports M4CreatorView.ApplicationModel
Imports M4View
Imports M4View.Messaging


Namespace ApplicationModel
    Public Class DBReportDialog
        Implements IDBReportDialog
        Public Sub New()
            InitializeComponent()
            Me.Owner = Application.Current.MainWindow
        End Sub
        Private Sub OnHeaderMouseDown(sender As Object, e As MouseButtonEventArgs) Handles HeaderBorder.MouseDown

            If e.ChangedButton = MouseButton.Left Then
                Me.DragMove()
            End If

        End Sub


        Public Sub ShowDialog(report As DBReport) Implements IDBReportDialog.ShowDialog
            Me.Report = report
            ' Any other report type leaves Header unchanged, which is Nothing on a new instance.
            Select Case report.ReportType
                Case DBReportType.Creation
                    Me.Header = "Database Creation Report"
                Case DBReportType.Verification
                    Me.Header = "Database Verification Report"
            End Select
            ' Both properties are plain auto-properties with no change notification, so they must
            ' be set before the data context for the bindings to see them.
            Me.DataContext = Me
            MyBase.ShowDialog()


        End Sub
        Public Property Header As String Implements IDBReportDialog.Header

        Public Property Report As DBReport Implements IDBReportDialog.Report

        Private Sub OnCopy(sender As Object, e As RoutedEventArgs)
            Try
                Copy()
            Catch ex As Exception
                MessageView.Show($"Exception in DBReportDialog.OnCopy: {ex.Message}", ex)
            End Try
        End Sub
        ''' <summary>
        ''' Writes each table header, then its main and history statuses when present, then the same
        ''' for each field report, with an empty line after every table. Example: a table with a
        ''' main status and one field without statuses gives "T", "Status: m", "F" and "".
        ''' </summary>
        Private Sub Copy()

            Dim ls As New List(Of String)
            If Report Is Nothing Then
                MessageView.Show("No report found.")
                Return
            End If

            For Each t As DBTableReport In Report.TableReports
                ls.Add(t.Header)
                If t.HasStatusMain Then
                    ls.Add("Status: " & t.StatusMain.Message)

                End If
                If t.HasStatusHistory Then
                    ls.Add("Status - History: " & t.StatusHistory.Message)

                End If
                For Each f As DBFieldReport In t.FieldReports
                    ls.Add(f.Header)
                    If f.HasStatusMain Then
                        ls.Add("Status: " & f.StatusMain.Message)

                    End If
                    If f.HasStatusHistory Then
                        ls.Add("Status - History: " & f.StatusHistory.Message)

                    End If
                Next
                ls.Add("")

            Next

            ' The lines are joined with CRLF, and Trim removes the trailing blank line left by the
            ' last table.
            Clipboard.SetText(String.Join(vbCrLf, ls).Trim)

        End Sub

        Private Sub OnClose(sender As Object, e As RoutedEventArgs)
            Me.Close()
        End Sub
    End Class
End Namespace
