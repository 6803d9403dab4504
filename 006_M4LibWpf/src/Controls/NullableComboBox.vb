' Extends ComboBox with an optional placeholder entry that stands for no selection. Callers supply
' items through M4ItemsSource and read or bind the choice through M4SelectedItem. The control
' builds the real ItemsSource as a CompositeCollection with the placeholder first. It maps the
' placeholder in SelectedItem to Nothing in M4SelectedItem, and Nothing back to the placeholder,
' in both directions. Each direction assigns only when the target differs by reference, so the
' round trip settles after one pass.
Imports System.Collections
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Namespace Controls
   
    Public Class NullableComboBox
        Inherits ComboBox

#Region "Dependency Properties"

        Public Shared ReadOnly M4ItemsSourceProperty As DependencyProperty = _
            DependencyProperty.Register("M4ItemsSource", _
            GetType(IEnumerable), _
            GetType(NullableComboBox), _
            New FrameworkPropertyMetadata(AddressOf OnM4ItemsSourceChanged))

        Public Shared ReadOnly M4SelectedItemProperty As DependencyProperty = _
            DependencyProperty.Register("M4SelectedItem", _
            GetType(Object), _
            GetType(NullableComboBox), _
            New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnM4SelectedItemChanged))

#End Region
        Public Sub New()
            MyBase.New()
        End Sub

        Private _NullItemHeader As String
        <Browsable(True), Category("NullableComboBox"), _
        Description("Text for item with value null.")> _
        Public Property NullItemHeader() As String
            Get
                Return _NullItemHeader
            End Get
            Set(ByVal value As String)
                _NullItemHeader = value
            End Set
        End Property
        Private _NullItem As NullItem
        Private ReadOnly Property NullItem() As NullItem
            Get
                ' The placeholder exists only when NullItemHeader is non-empty (Nothing compares
                ' equal to an empty string here). Once built it is cached, so a header set after
                ' the first read does not replace it.
                If _NullItem Is Nothing AndAlso NullItemHeader <> "" Then
                    _NullItem = New NullItem(NullItemHeader)
                End If
                Return _NullItem
            End Get
        End Property

        <Browsable(True), Category("NullableComboBox"), _
        Description("Use this as items source if you want to use ShowNullItem.")> _
        Public Property M4ItemsSource() As IEnumerable
            Get
                Return CType(GetValue(M4ItemsSourceProperty), IEnumerable)
            End Get
            Set(ByVal value As IEnumerable)
                SetValue(M4ItemsSourceProperty, value)
            End Set
        End Property

        Private Shared Sub OnM4ItemsSourceChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim box As NullableComboBox = CType(d, NullableComboBox)
            ' A fresh composite is built on every source change. With header "(none)" and items A,
            ' B the combo lists (none), A, B; with no header it lists just A, B. With a Nothing
            ' source it lists only the placeholder, or nothing at all.
            Dim collections As New CompositeCollection()
            Dim m4ItemsContainer As New CollectionContainer()

            If Not box.NullItem Is Nothing Then collections.Add(box.NullItem)
            If Not box.M4ItemsSource Is Nothing Then
                m4ItemsContainer.Collection = box.M4ItemsSource
                collections.Add(m4ItemsContainer)
            End If

            DirectCast(box, ComboBox).ItemsSource = collections
            ' Replacing ItemsSource changes the item list, so the bound M4SelectedItem is applied
            ' again against the new items.
            SetSelectedItem(box)
        End Sub

        <Browsable(True), Category("NullableComboBox"), _
                Description("Use this as selected item if you want to use ShowNullItem.")> _
        Public Property M4SelectedItem() As Object
            Get
                Return GetValue(M4SelectedItemProperty)
            End Get
            Set(ByVal value As Object)
                SetValue(M4SelectedItemProperty, value)
            End Set
        End Property

        Private Shared Sub OnM4SelectedItemChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            SetSelectedItem(CType(d, NullableComboBox))
        End Sub

        Private Shared Sub SetSelectedItem(ByVal box As NullableComboBox)
            Dim newSelectedItem As Object = Nothing
            ' Nothing maps to the placeholder only when one exists; without a header, Nothing is
            ' passed straight to SelectedItem.
            If box.M4SelectedItem Is Nothing AndAlso Not box.NullItem Is Nothing Then
                newSelectedItem = box.NullItem
            Else
                newSelectedItem = box.M4SelectedItem
            End If
            ' The reference check avoids a redundant assignment that would raise SelectionChanged
            ' again.
            If Not (box.SelectedItem Is newSelectedItem) Then box.SelectedItem = newSelectedItem
        End Sub

        Private Sub OnNullableComboBoxSelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles Me.SelectionChanged
            Dim newM4SelectedItem As Object = Nothing
            ' Picking the placeholder writes Nothing back to M4SelectedItem, which binds two-way
            ' by default, so a bound source receives no value rather than the placeholder object.
            If TypeOf Me.SelectedItem Is NullItem Then
                newM4SelectedItem = Nothing
            Else
                newM4SelectedItem = Me.SelectedItem
            End If
            If Not Me.M4SelectedItem Is newM4SelectedItem Then Me.M4SelectedItem = newM4SelectedItem
        End Sub

    End Class

End Namespace
