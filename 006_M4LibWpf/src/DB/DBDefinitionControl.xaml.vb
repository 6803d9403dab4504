' Builds the control from its markup; it adds no behaviour of its own.
Imports System.Windows.Controls

Namespace DB
    Partial Public Class DBDefinitionControl
        Inherits UserControl

        Public Sub New()
            MyBase.New()
            InitializeComponent()
        End Sub
    End Class
End Namespace
