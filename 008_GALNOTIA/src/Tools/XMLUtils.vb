' Reparses XML text and writes it back indented by four spaces per level, returning the result as
' a string.
Imports System.IO
Imports System.Text
Imports System.Xml



Namespace Tools
    Public Class XMLUtils
        Public Shared Function FormatXml(unformattedXml As String) As String
            Dim xmlDoc As New XmlDocument()
            If unformattedXml Is Nothing Then
                Throw New ArgumentNullException("unformattedXml")
            End If
            ' Malformed input throws here, before any writer is created.
            xmlDoc.LoadXml(unformattedXml)
            Dim sb As New StringBuilder()
            Dim sw As New StringWriter(sb)
            Dim xtw As XmlTextWriter = Nothing
            Try
                xtw = New XmlTextWriter(sw)
                xtw.Formatting = Formatting.Indented
                xtw.Indentation = 4
                xmlDoc.WriteTo(xtw)
            Finally
                If xtw IsNot Nothing Then
                    xtw.Close()
                End If
            End Try
            ' Closing the writer leaves the StringBuilder contents readable.
            Return sb.ToString()
        End Function
    End Class
End Namespace
