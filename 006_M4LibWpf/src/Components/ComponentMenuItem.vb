' MenuItem that binds itself to a MenuItemDataView whenever that becomes its DataContext, taking
' header, enabled state, visibility and command from the view model.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports M4View.Menu

Namespace Components

    Public Class ComponentMenuItem
        Inherits System.Windows.Controls.MenuItem

        Private Sub ComponentMenuItem_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
            ' Other DataContext values leave any earlier bindings in place.
            If Me.DataContext IsNot Nothing AndAlso TypeOf Me.DataContext Is MenuItemDataView Then
                Dim b As Binding

                b = New Binding("ItemData.Title")
                ' The source is pinned to the current DataContext object, so a new DataContext
                ' only takes effect through this handler rebinding.
                b.Source = Me.DataContext
                Me.SetBinding(HeaderedItemsControl.HeaderProperty, b)

                b = New Binding("ItemData.IsEnabled")
                b.Source = Me.DataContext
                Me.SetBinding(UIElement.IsEnabledProperty, b)

                b = New Binding("ItemData.IsVisible")
                ' The converter maps the boolean IsVisible to a Visibility value.
                b.Converter = New ValueConverter.VisibilityConverter
                b.Source = Me.DataContext
                Me.SetBinding(UIElement.VisibilityProperty, b)

                b = New Binding("Command")
                b.Source = Me.DataContext
                Me.SetBinding(MenuItem.CommandProperty, b)
            End If
        End Sub

    End Class

End Namespace
