Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Navigation
Imports M4LibWpf.Components
Imports M4View.Common
Imports M4View.Main
Namespace MainControls
''' <summary> Interaction logic for StartControl.xaml </summary>
Public Class StartControl
	Inherits ComponentControl

	Public Sub New()

		' Dieser Aufruf ist für den Designer erforderlich.
		InitializeComponent()

		' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

	End Sub

#Region "Event handler"

	''' <summary>
	''' The Hyperlinks' NavigateUri only makes them raise RequestNavigate. The handlers ask the shared view to
	''' show a main control.
	''' </summary>
	Private Sub OnShowClient(sender As Object, e As RoutedEventArgs)
		SharedView.MainControlsView.ShowMainControl(MainControlType.ClientControl)
	End Sub

	Private Sub OnShowUserDBDefinitions(sender As Object, e As RoutedEventArgs)
		SharedView.MainControlsView.ShowMainControl(MainControlType.UserDBDefinitionsControl)
	End Sub

	Private Sub OnShowDBDefinitionSelector(sender As Object, e As RoutedEventArgs)
		SharedView.MainControlsView.ShowMainControl(MainControlType.DBDefinitionSelectorControl)
	End Sub

	Private Sub OnShowAppDBCreator(sender As Object, e As RoutedEventArgs)
		SharedView.MainControlsView.ShowMainControl(MainControlType.AppDBCreatorControl)
	End Sub

	Private Sub OnShowAppModel(sender As Object, e As RoutedEventArgs)
		SharedView.MainControlsView.ShowMainControl(MainControlType.AppModelControl)
	End Sub

	''' <summary>
	''' These are the same targets as the Window menu in MainWindow, so each link and its menu entry
	''' open the same module.
	''' </summary>
	Private Sub OnShowLicenses(sender As Object, e As RequestNavigateEventArgs)
		SharedView.MainControlsView.ShowMainControl(MainControlType.LicenseControl)
	End Sub

#End Region

End Class
End Namespace
