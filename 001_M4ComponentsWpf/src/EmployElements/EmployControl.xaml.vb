' A component control that exposes an EmployRowView through IEmployRowComponent. Setting View
' makes the control its own DataContext and raises a change notification, so the markup binds
' through View.
Namespace EmployElements
Public Class EmployControl
    Inherits M4LibWpf.Components.ComponentControl
    Implements M4ComponentsView.EmployComponents.IEmployRowComponent
    Private _View As M4ComponentsView.EmployElements.EmployRowView
    Sub New()
        MyBase.new()
        Me.InitializeComponent()
    End Sub
    Public Property View As M4ComponentsView.EmployElements.EmployRowView Implements M4ComponentsView.EmployComponents.IEmployRowComponent.View
        Get
            Return _View
        End Get
        Set(value As M4ComponentsView.EmployElements.EmployRowView)
            _View = value
            MyBase.DataContext = Me
            Me.RaisePropertyChanged("View")
        End Set
    End Property

End Class
End Namespace
