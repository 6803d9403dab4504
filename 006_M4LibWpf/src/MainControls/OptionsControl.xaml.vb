' Options screen hosted as a component, with its XAML bound to a new OptionsView created for each
' instance.
Imports M4LibWpf.Components
Imports M4View.Main
Namespace MainControls
Public Class OptionsControl
	Inherits ComponentControl

	Private ReadOnly view As OptionsView
	Public Sub New()

		InitializeComponent()
		view = New OptionsView()
		DataContext = view
	End Sub

End Class
End Namespace
