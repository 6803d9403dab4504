Namespace Common
    Partial Public Class AppModelTree
        Inherits System.Windows.Controls.TreeView
    End Class
End Namespace
