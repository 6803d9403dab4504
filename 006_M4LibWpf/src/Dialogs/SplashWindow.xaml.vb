' Builds the splash window from its markup with no further logic.
Imports System.Windows

Namespace Dialogs
    Partial Public Class SplashWindow
        Inherits Window

        Public Sub New()
            MyBase.New()
            InitializeComponent()
        End Sub
    End Class
End Namespace
