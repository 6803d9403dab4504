' Serializable list of LanguageFile records whose GetLanguageFile returns the first record with a
' matching LanguageKey, or Nothing if none matches.
Imports System.Runtime.Serialization

Namespace ApplicationModel
<CollectionDataContract>
Public Class LanguageFiles
    Inherits List(Of LanguageFile)

    Public Function GetLanguageFile(key As String) As LanguageFile
        For Each item As LanguageFile In Me
            If item.LanguageKey = key Then Return item
        Next

        Return Nothing
    End Function

End Class
End Namespace
