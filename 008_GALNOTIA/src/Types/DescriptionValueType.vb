' Pairs a display description with a value of any type.
Imports System.Xml.Serialization
Namespace Types
    Public Class DescriptionValueType
        Public Property Description As String
        Public Property Value As Object
        Public ReadOnly Property ValueString As String
            Get
                ' A missing value yields an empty string instead of a null-reference failure.
                If Value Is Nothing Then Return ""
                Return Value.ToString()
            End Get
        End Property

    End Class
End Namespace
