Namespace Controls

    ''' <summary>
    ''' TextBox for a whole number: Value (two-way by default) follows the typed text, Nothing when
    ''' it is empty; text that is no number leaves Value as it was.
    ''' </summary>
    Public Class IntegerEditor
        Inherits TextBox

        Public Shared ReadOnly ValueProperty As DependencyProperty =
            DependencyProperty.Register("Value", GetType(Integer?), GetType(IntegerEditor),
                New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnValueChanged))

        Public Property Value As Integer?
            Get
                Return CType(GetValue(ValueProperty), Integer?)
            End Get
            Set(value As Integer?)
                SetValue(ValueProperty, value)
            End Set
        End Property

        Private Shared Sub OnValueChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim editor = DirectCast(d, IntegerEditor)
            Dim text = If(e.NewValue Is Nothing, "", e.NewValue.ToString)
            If editor.Text <> text Then editor.Text = text
        End Sub

        Protected Overrides Sub OnTextChanged(e As TextChangedEventArgs)
            MyBase.OnTextChanged(e)
            Dim number As Integer
            If Text.Trim = "" Then
                Value = Nothing
            ElseIf Integer.TryParse(Text, number) Then
                Value = number
            End If
        End Sub

    End Class

End Namespace
