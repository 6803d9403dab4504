Imports System.Windows.Markup

Namespace Extensions

    ''' <summary>
    ''' XAML text from the language resources: {ext:ResourceView Key=Copy} gives the string under
    ''' Key, or the key itself when no resource holds it.
    ''' </summary>
    Public Class ResourceView
        Inherits MarkupExtension

        Public Property Key As String

        Public Overrides Function ProvideValue(serviceProvider As IServiceProvider) As Object
            Return GALNOTIA.Tools.Resources.GetString(Key)
        End Function

    End Class

End Namespace
