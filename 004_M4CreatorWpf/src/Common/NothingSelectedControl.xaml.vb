Namespace Common
    Partial Public Class NothingSelectedControl
        Inherits System.Windows.Controls.UserControl
    End Class
End Namespace
