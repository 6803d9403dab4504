' Loads an XML file's full text, given either an absolute path or one relative to the application
' directory. It throws FileNotFoundException carrying the resolved path when the file is missing.
' The one-argument overload passes an empty directory, so Path.Combine leaves the given path
' unchanged.
Imports System.IO

Namespace Tools
  Public Class XMLReader

    Public Shared Function ReadXMLFromFile(filePathAndName As String) As String
      Return ReadXMLFromFile(filePathAndName, "", PathType.Absolute)
    End Function

    Public Shared Function ReadXMLFromFile(fileName As String, path As String, pathType As PathType) As String

      Dim filePathAndName As String = ""

      Select Case pathType
        Case PathType.Absolute
          filePathAndName = IO.Path.Combine(path, fileName)
        Case PathType.Relative
          filePathAndName = IO.Path.Combine(IO.Path.Combine(M4App.AppProperties.AppDirectory, path), fileName)
      End Select

      'Check for file existence
      If Not IO.File.Exists(filePathAndName) Then
        Throw New FileNotFoundException("XML source not found.", filePathAndName)
      End If

      'Read information from XML file
      Return IO.File.ReadAllText(filePathAndName)

    End Function

  End Class
End Namespace
