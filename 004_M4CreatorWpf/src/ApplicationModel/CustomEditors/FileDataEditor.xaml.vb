' Property-grid editor for a FileData value. It wraps the value in a FileDataView bound to its
' main panel and lets the user pick a file. The chosen path is split into a name and a directory
' and written back into the view's FileData. Browsing relies on the view that the data-context
' handler created first.
Option Strict On
Option Explicit On
Option Infer Off

Imports M4View.Messaging
Imports System.Windows
Imports System.Windows.Markup
Imports System.IO
Imports Xceed.Wpf.Toolkit.PropertyGrid

Namespace ApplicationModel.CustomEditors
    
    ''' <summary>
    ''' Interaction logic for FileDataEditor.xaml
    ''' </summary>
    Public Partial Class FileDataEditor
        Inherits Controls.UserControl

        ''' <summary>
        ''' Created in OnDataContextChanged and used by Browse to write the chosen path.
        ''' </summary>
        Private view As M4CreatorView.ApplicationModel.FileDataView
        ''' <summary>
        ''' Passed unchanged as the open-file dialog's Filter, so it must follow that property's
        ''' "label|pattern" pair format.
        ''' </summary>
        Public Property FilterExpression As String

        Public Sub New()
            MyBase.New()
            InitializeComponent()
        End Sub

        Private Sub OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles MyBase.DataContextChanged
            If TypeOf Me.DataContext Is Xceed.Wpf.Toolkit.PropertyGrid.PropertyItem Then
                Dim item As PropertyItem = CType(Me.DataContext, PropertyItem)
                If TypeOf CType(item, CustomPropertyItem).Value Is GALNOTIA.ApplicationModel.FileData Then
                    Dim fileData As GALNOTIA.ApplicationModel.FileData = CType(CType(item, CustomPropertyItem).Value, GALNOTIA.ApplicationModel.FileData)
                    view = New M4CreatorView.ApplicationModel.FileDataView(fileData)
                    Me.MainPanel.DataContext = view
                End If
            End If
        End Sub

        ''' <summary>
        ''' Any failure while browsing is reported to the user through MessageView instead of
        ''' escaping the click handler.
        ''' </summary>
        Private Sub OnBrowse(sender As Object, e As RoutedEventArgs)
            Try
                Me.Browse()
            Catch ex As Exception
                MessageView.Show("Exception in FileDataEditor.OnBrowse: " & vbCrLf & ex.Message, ex)
            End Try
        End Sub

        Private Sub Browse()
            Dim o As New Microsoft.Win32.OpenFileDialog()
            o.Filter = Me.FilterExpression
            ' ShowDialog returns a nullable Boolean, so a cancelled dialog leaves the FileData
            ' untouched.
            If o.ShowDialog() = True Then
                ' For example, C:\Data\input.csv gives FileName "input.csv" and Directory
                ' "C:\Data".
                Me.view.FileData.FileName = Path.GetFileName(o.FileName)
                Me.view.FileData.Directory = Path.GetDirectoryName(o.FileName)
            End If
        End Sub
    End Class

End Namespace
