' Plain record pairing a language name and key with a file name.
Namespace ApplicationModel
Public Class LanguageFile
    Property LanguageName As String
    Property LanguageKey As String
    Property FileName As String

End Class
End Namespace
