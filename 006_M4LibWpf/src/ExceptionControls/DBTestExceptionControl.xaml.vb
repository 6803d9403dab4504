' Displays the outcome of a database test. The constructor stores the TestResult and binds only
' TestResultPanel to the control. The hyperlink handlers send the user to the database definition
' screens or the client screen through SharedView.MainControlsView.
Imports GALNOTIA.ApplicationModel
Imports M4LibWpf.Components
Imports M4View.Common

Namespace ExceptionControls
Public Class DBTestExceptionControl
    Inherits ComponentControl

#Region "Public Properties"
    Public Property TestResult() As TestResult
#End Region

#Region "Create and Destroy"
    Public Sub New(testResult As TestResult)
        InitializeComponent()
        Me.TestResult = testResult
        ' Only this panel gets the control as its DataContext, so elements outside it keep the
        ' inherited context and cannot bind to TestResult.
        Me.TestResultPanel.DataContext = Me
    End Sub
#End Region

#Region "Event Handlers"

    Private Sub OnShowUserDBDefinitions(sender As System.Object, e As System.Windows.Navigation.RequestNavigateEventArgs)
        SharedView.MainControlsView.ShowMainControl(M4View.Main.MainControlType.UserDBDefinitionsControl)
    End Sub

    Private Sub OnShowDBDefinitionSelector(sender As System.Object, e As System.Windows.Navigation.RequestNavigateEventArgs)
        SharedView.MainControlsView.ShowMainControl(M4View.Main.MainControlType.DBDefinitionSelectorControl)
    End Sub

    Private Sub OnShowClient(ByVal sender As Object, ByVal e As System.Windows.Navigation.RequestNavigateEventArgs)
        SharedView.MainControlsView.ShowMainControl(M4View.Main.MainControlType.ClientControl)
    End Sub
#End Region

End Class
End Namespace
