' Adapts the WPF system clipboard to IClipboard by passing text straight through to
' System.Windows.Clipboard for writing and reading.
Imports System.Windows
Imports M4View.Common

Namespace Common


    Public Class ClipboardWpf
        Implements IClipboard

#Region "Methods"

        Public Sub SetText(text As String) Implements IClipboard.SetText
            Clipboard.SetText(text)
        End Sub

        Public Function GetText() As String Implements IClipboard.GetText
            Return Clipboard.GetText
        End Function

#End Region
    End Class

End Namespace
