' Stand-in for the Xceed WPF toolkit's PropertyGrid (not served here): a small working grid that
' lists the selected object's browsable properties by category and PropertyOrder and edits each
' with the EditorTemplateDefinition that matches it (by property name, then by type), else a
' TextBox. The editors get a PropertyItem as their DataContext.
Imports System.ComponentModel
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes

Namespace Xceed.Wpf.Toolkit.PropertyGrid

    ''' <summary>The editor (EditingTemplate) for the properties named or typed in TargetProperties.</summary>
    Public Class EditorTemplateDefinition
        ''' <summary>Property names (String) and property types (Type; base types and interfaces match too).</summary>
        Public ReadOnly Property TargetProperties As New List(Of Object)
        Public Property EditingTemplate As Windows.DataTemplate
    End Class

    Public Class PropertyItemBase
        Implements INotifyPropertyChanged

        ''' <summary>The grid for a property of the selected object, the parent PropertyItem for a property of an expanded value.</summary>
        Public Property ParentElement As Object

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub RaisePropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

    Public Class CustomPropertyItem
        Inherits PropertyItemBase

        Private _Value As Object
        Public Overridable Property Value As Object
            Get
                Return _Value
            End Get
            Set(value As Object)
                _Value = value
                RaisePropertyChanged(NameOf(Me.Value))
            End Set
        End Property
    End Class

    ''' <summary>One property of Instance; Value reads and writes it.</summary>
    Public Class PropertyItem
        Inherits CustomPropertyItem

        Public Sub New(instance As Object, descriptor As PropertyDescriptor, parentElement As Object)
            Me.Instance = instance
            Me.PropertyDescriptor = descriptor
            Me.ParentElement = parentElement
            Dim order = TryCast(descriptor.Attributes(GetType(PropertyOrderAttribute)), PropertyOrderAttribute)
            PropertyOrder = If(order Is Nothing, Integer.MaxValue, order.Order)
            IsExpandable = descriptor.Attributes(GetType(ExpandableObjectAttribute)) IsNot Nothing
            If TypeOf instance Is INotifyPropertyChanged Then AddHandler DirectCast(instance, INotifyPropertyChanged).PropertyChanged, AddressOf OnInstancePropertyChanged
        End Sub

        Public ReadOnly Property Instance As Object
        Public ReadOnly Property PropertyDescriptor As PropertyDescriptor
        Public ReadOnly Property PropertyOrder As Integer
        Public ReadOnly Property IsExpandable As Boolean

        Public ReadOnly Property Name As String
            Get
                Return PropertyDescriptor.Name
            End Get
        End Property
        Public ReadOnly Property DisplayName As String
            Get
                Return PropertyDescriptor.DisplayName
            End Get
        End Property
        Public ReadOnly Property Description As String
            Get
                Return PropertyDescriptor.Description
            End Get
        End Property
        Public ReadOnly Property Category As String
            Get
                Return PropertyDescriptor.Category
            End Get
        End Property
        Public ReadOnly Property PropertyType As Type
            Get
                Return PropertyDescriptor.PropertyType
            End Get
        End Property
        Public ReadOnly Property IsReadOnly As Boolean
            Get
                Return PropertyDescriptor.IsReadOnly
            End Get
        End Property

        ''' <summary>
        ''' Text from a TextBox is converted to the property's type, read as WPF shows it (invariant
        ''' numbers); a failed conversion throws to the binding.
        ''' </summary>
        Public Overrides Property Value As Object
            Get
                Return PropertyDescriptor.GetValue(Instance)
            End Get
            Set(value As Object)
                If IsReadOnly Then Return
                If TypeOf value Is String AndAlso PropertyType IsNot GetType(String) AndAlso PropertyType IsNot GetType(Object) Then
                    value = If(CStr(value) = "" AndAlso Not PropertyType.IsValueType, Nothing, PropertyDescriptor.Converter.ConvertFromInvariantString(CStr(value)))
                End If
                PropertyDescriptor.SetValue(Instance, value)
                If Not TypeOf Instance Is INotifyPropertyChanged Then RaisePropertyChanged(NameOf(Me.Value))
            End Set
        End Property

        Private Sub OnInstancePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If String.IsNullOrEmpty(e.PropertyName) OrElse e.PropertyName = Name Then RaisePropertyChanged(NameOf(Me.Value))
        End Sub

        Friend Sub Detach()
            If TypeOf Instance Is INotifyPropertyChanged Then RemoveHandler DirectCast(Instance, INotifyPropertyChanged).PropertyChanged, AddressOf OnInstancePropertyChanged
        End Sub
    End Class

    ''' <summary>
    ''' Unlike the toolkit's PropertyGrid, which is a templated Control with a search box, sort
    ''' buttons and a description panel, this one is a ContentControl whose Content is only a
    ''' scrolling list of category headers and rows. It is always grouped by category and shows each
    ''' description only as its label's tooltip.
    ''' </summary>
    Public Class PropertyGrid
        Inherits Windows.Controls.ContentControl

        Public Shared ReadOnly SelectedObjectProperty As Windows.DependencyProperty =
            Windows.DependencyProperty.Register(NameOf(SelectedObject), GetType(Object), GetType(PropertyGrid),
                                                New Windows.PropertyMetadata(Nothing, AddressOf OnSelectedObjectChanged))

        ''' <summary>
        ''' A plain List, where the toolkit exposes an EditorDefinitionCollection.
        ''' </summary>
        Public ReadOnly Property EditorDefinitions As New List(Of EditorTemplateDefinition)

        Private ReadOnly items As New List(Of PropertyItem)
        Private ReadOnly textBoxTemplate As Windows.DataTemplate = CreateTextBoxTemplate()

        Public Property SelectedObject As Object
            Get
                Return GetValue(SelectedObjectProperty)
            End Get
            Set(value As Object)
                SetValue(SelectedObjectProperty, value)
            End Set
        End Property

        Private Shared Sub OnSelectedObjectChanged(d As Windows.DependencyObject, e As Windows.DependencyPropertyChangedEventArgs)
            DirectCast(d, PropertyGrid).ShowProperties()
        End Sub

        Private Sub ShowProperties()
            For Each item In items
                item.Detach()
            Next
            items.Clear()
            Dim panel As New Windows.Controls.StackPanel
            If SelectedObject IsNot Nothing Then AddItems(panel, SelectedObject, Me)
            Content = New Windows.Controls.ScrollViewer With {.Content = panel, .VerticalScrollBarVisibility = Windows.Controls.ScrollBarVisibility.Auto}
        End Sub

        Private Sub AddItems(panel As Windows.Controls.Panel, instance As Object, parentElement As Object)
            Dim newItems As New List(Of PropertyItem)
            For Each descriptor As PropertyDescriptor In TypeDescriptor.GetProperties(instance)
                If descriptor.IsBrowsable Then newItems.Add(New PropertyItem(instance, descriptor, parentElement))
            Next
            items.AddRange(newItems)
            Dim category As String = Nothing
            For Each item In newItems.OrderBy(Function(i) i.Category).ThenBy(Function(i) i.PropertyOrder).ThenBy(Function(i) i.DisplayName)
                If item.Category <> category Then
                    category = item.Category
                    panel.Children.Add(New Windows.Controls.TextBlock With {.Text = category, .FontWeight = Windows.FontWeights.Bold,
                                       .Background = Windows.Media.Brushes.Gainsboro, .Padding = New Windows.Thickness(2)})
                End If
                panel.Children.Add(CreateRow(item))
            Next
        End Sub

        Private Function CreateRow(item As PropertyItem) As Windows.UIElement
            Dim row As New Windows.Controls.DockPanel With {.Margin = New Windows.Thickness(2, 1, 2, 1)}
            Dim label As New Windows.Controls.TextBlock With {.Text = item.DisplayName, .ToolTip = item.Description, .Width = 160}
            Windows.Controls.DockPanel.SetDock(label, Windows.Controls.Dock.Left)
            row.Children.Add(label)
            row.Children.Add(New Windows.Controls.ContentPresenter With {.Content = item, .ContentTemplate = If(FindEditor(item), textBoxTemplate)})
            If Not item.IsExpandable Then Return row

            ' The value's own properties are listed when the row is expanded, again after the value changes.
            Dim expander As New Windows.Controls.Expander With {.Header = row, .HorizontalContentAlignment = Windows.HorizontalAlignment.Stretch}
            AddHandler expander.Expanded,
                Sub()
                    If expander.Content IsNot Nothing OrElse item.Value Is Nothing Then Return
                    Dim children As New Windows.Controls.StackPanel With {.Margin = New Windows.Thickness(16, 0, 0, 0)}
                    AddItems(children, item.Value, item)
                    expander.Content = children
                End Sub
            AddHandler item.PropertyChanged,
                Sub()
                    expander.Content = Nothing
                    expander.IsExpanded = False
                End Sub
            Return expander
        End Function

        ''' <summary>A definition naming the property wins over one for its type; an exact type over a base type or interface.</summary>
        Private Function FindEditor(item As PropertyItem) As Windows.DataTemplate
            Dim type = If(Nullable.GetUnderlyingType(item.PropertyType), item.PropertyType)
            Dim definition = EditorDefinitions.FirstOrDefault(Function(d) d.TargetProperties.Contains(item.Name))
            If definition Is Nothing Then definition = EditorDefinitions.FirstOrDefault(Function(d) d.TargetProperties.Contains(type))
            If definition Is Nothing Then definition = EditorDefinitions.FirstOrDefault(Function(d) d.TargetProperties.OfType(Of Type).Any(Function(t) t.IsAssignableFrom(type)))
            Return definition?.EditingTemplate
        End Function

        ''' <summary>
        ''' Every property that no definition matches gets this one TextBox editor, Booleans, enums,
        ''' numbers and dates included. For such types the toolkit's grid supplies its own check
        ''' box, combo box and up-down editors.
        ''' </summary>
        Private Shared Function CreateTextBoxTemplate() As Windows.DataTemplate
            Dim box As New Windows.FrameworkElementFactory(GetType(Windows.Controls.TextBox))
            box.SetBinding(Windows.Controls.TextBox.TextProperty, New Windows.Data.Binding(NameOf(PropertyItem.Value)) With {.Mode = Windows.Data.BindingMode.TwoWay, .ValidatesOnExceptions = True})
            box.SetBinding(Windows.Controls.TextBox.IsReadOnlyProperty, New Windows.Data.Binding(NameOf(PropertyItem.IsReadOnly)))
            Return New Windows.DataTemplate With {.VisualTree = box}
        End Function

    End Class

End Namespace
