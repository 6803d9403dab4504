' Creates a DBDefinitionSelectorView once, at construction, and sets it as the DataContext, so the
' control's markup bindings resolve against that view.
Imports M4View.Common
Imports M4View.Main
Imports System.Runtime.CompilerServices

Namespace DB
    Partial Public Class DBDefinitionSelectorControl
        Inherits M4LibWpf.Components.ComponentControl

        Dim view As DBDefinitionSelectorView

        Public Sub New()
            MyBase.New()
            InitializeComponent()
            view = New DBDefinitionSelectorView
            DataContext = view
        End Sub

    End Class
End Namespace
