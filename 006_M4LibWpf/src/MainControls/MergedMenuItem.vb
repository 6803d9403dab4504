' Pairs a menu container with the item merged into it, for later removal.
Imports System.Windows.Controls

Namespace MainControls
Public Class MergedMenuItem
	Public Parent As ItemsControl
	Public Child As ItemsControl
End Class
End Namespace
