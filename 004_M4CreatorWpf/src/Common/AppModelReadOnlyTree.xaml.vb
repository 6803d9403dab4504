' Code-behind whose constructor only loads the component's XAML markup.
Imports GALNOTIA

Namespace Common
    Partial Public Class AppModelReadOnlyTree

        Public Sub New()
            InitializeComponent()
        End Sub
    End Class

End Namespace
