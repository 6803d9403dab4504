' DatePicker that puts its own TextBlock into the template's watermark slot so its text and
' opacity follow the Watermark and WatermarkOpacity properties. On Loaded it finds PART_TextBox
' and its PART_Watermark and installs the lazily built block. The change callbacks update that
' block only once the watermark control has been found; values set earlier are read when the block
' is first created. A failed template lookup sets a shared flag that turns the feature off for
' every instance.
Imports System.Windows
Imports System.Windows.Controls

Namespace Controls


    Public Class CustomDatePicker
        Inherits System.Windows.Controls.DatePicker

        ''' <summary>
        ''' Shared by all instances: after one exception, no picker looks for the watermark again.
        ''' </summary>
        Private Shared waterMarkNotFound As Boolean = False
        Private watermarkControl As ContentControl

        Public Shared ReadOnly WatermarkProperty As DependencyProperty = DependencyProperty.Register("Watermark", GetType(System.String), GetType(CustomDatePicker), New FrameworkPropertyMetadata(AddressOf OnWatermarkChanged))
        ''' <summary>
        ''' Defaults to 0.5 when not set.
        ''' </summary>
        Public Shared ReadOnly WatermarkOpacityProperty As DependencyProperty = DependencyProperty.Register("WatermarkOpacity", GetType(System.Double), GetType(CustomDatePicker), New FrameworkPropertyMetadata(0.5, AddressOf OnWatermarkOpacityChanged))

        Private Sub CustomDatePicker_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

            If waterMarkNotFound Then
                Exit Sub
            End If
            Try
                Dim t As TextBox = CType(Me.Template.FindName("PART_TextBox", Me), TextBox)
                ' A template without these parts leaves watermarkControl Nothing, and the change
                ' callbacks then do nothing.
                If t Is Nothing Then Exit Sub
                watermarkControl = CType(t.Template.FindName("PART_Watermark", t), ContentControl)
                If watermarkControl Is Nothing Then Exit Sub
                watermarkControl.Content = WatermarkBlock
            Catch ex As Exception
                waterMarkNotFound = True
            End Try
        End Sub

        Public Property Watermark As String
            Get
                Return CType(GetValue(WatermarkProperty), String)
            End Get
            Set(value As String)
                SetValue(WatermarkProperty, value)
            End Set
        End Property

        Private Shared Sub OnWatermarkChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim cdp As CustomDatePicker = d

            ' Before Loaded there is no control to update; the current value is read when
            ' WatermarkBlock is first built.
            If cdp.watermarkControl Is Nothing Then
                Exit Sub
            End If

            If e.NewValue Is Nothing Then
                cdp.WatermarkBlock.Text = Nothing
                Return
            End If

            cdp.WatermarkBlock.Text = e.NewValue.ToString
        End Sub

        Dim _WatermarkBlock As TextBlock
        Private ReadOnly Property WatermarkBlock As TextBlock
            Get
                ' Built on first access from the current property values; after that only the
                ' change callbacks update it.
                If _WatermarkBlock Is Nothing Then
                    _WatermarkBlock = New TextBlock
                    _WatermarkBlock.Text = Watermark
                    _WatermarkBlock.Opacity = WatermarkOpacity
                End If
                Return _WatermarkBlock
            End Get
        End Property

        Public Property WatermarkOpacity As Double
            Get
                Return CType(GetValue(WatermarkOpacityProperty), Double)
            End Get
            Set(value As Double)
                SetValue(WatermarkOpacityProperty, value)
            End Set
        End Property

        Private Shared Sub OnWatermarkOpacityChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim cdp As CustomDatePicker = d

            If cdp.watermarkControl Is Nothing Then
                Exit Sub
            End If

            If e.NewValue IsNot Nothing Then
                cdp.WatermarkBlock.Opacity = DirectCast(e.NewValue, Double)
            End If
        End Sub

    End Class


End Namespace
