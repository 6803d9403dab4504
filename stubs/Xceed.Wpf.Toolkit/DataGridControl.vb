' Stand-in for the Xceed WPF data grid (DataGridControl, not served here): a plain WPF DataGrid under the Xceed name and XAML namespace.
<Assembly: System.Windows.Markup.XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/datagrid", "Xceed.Wpf.DataGrid")>

Namespace Xceed.Wpf.DataGrid

    ''' <summary>The grid of the result lists; columns are generated from the bound rows.</summary>
    Public Class DataGridControl
        Inherits System.Windows.Controls.DataGrid
    End Class

End Namespace
