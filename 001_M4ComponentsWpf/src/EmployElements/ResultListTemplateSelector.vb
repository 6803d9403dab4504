' Picks a template for each value in a result list. Null gives DefaultListTemplate and a Boolean
' gives the true or false template. Text containing "|" gives ImageListTemplate, for example
' "a|b", and anything else gives the default. Exceptions are logged and give ExceptionTemplate.
Imports System.Windows
Imports System.Windows.Controls

Namespace EmployElements
Public Class ResultListTemplateSelector
    Inherits DataTemplateSelector
    Public Property DefaultListTemplate As DataTemplate
    Public Property ImageListTemplate As DataTemplate
    Public Property TrueListTemplate As DataTemplate
    Public Property FalseListTemplate As DataTemplate
    Public Property ExceptionTemplate As DataTemplate
    '>>> implement SelectTemplate>>>
    Public Overrides Function SelectTemplate(ByVal item As Object,
        ByVal container As DependencyObject) As DataTemplate
        Try
            If item Is Nothing Then
                Return Me.DefaultListTemplate
            ElseIf TypeOf item Is Boolean Then
                If CType(item, Boolean) = True Then Return Me.TrueListTemplate
                Return Me.FalseListTemplate
            ElseIf item.ToString.Contains("|") Then
                ' Con imagen
                Return Me.ImageListTemplate
            Else
                ' Sin imagen
                Return Me.DefaultListTemplate
            End If

        Catch ex As Exception
            ' The log text names EmployListTemplateSelector, not this class name.
            GALNOTIA.Tools.LogManager.LogException("Exception in EmployListTemplateSelector.SelectTemplate:" & vbNewLine & ex.Message, ex)
            Return Me.ExceptionTemplate
        End Try

    End Function
End Class
End Namespace
