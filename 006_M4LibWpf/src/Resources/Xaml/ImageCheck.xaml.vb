' Grid-derived element whose content comes entirely from its XAML definition.
Imports System.Windows.Controls
Namespace Resources.Xaml
Public Class ImageCheck
	Inherits Grid
	Public Sub New()

		InitializeComponent()

	End Sub
End Class
End Namespace
