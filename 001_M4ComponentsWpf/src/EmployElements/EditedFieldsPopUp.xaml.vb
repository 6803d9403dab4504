' Code-behind that only loads the popup's markup on construction.
Namespace EmployElements
Public Class EditedFieldsPopUp
    Sub New()
        MyBase.New()
        Me.InitializeComponent()
    End Sub

End Class
End Namespace
