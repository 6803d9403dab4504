' Small string helpers: a ToString that keeps Nothing as Nothing, a search for a numbered name not
' yet in use, path joining that stops a leading backslash or drive prefix on a later fragment from
' discarding earlier ones, and whole-number percent formatting.
Imports System.Globalization

Namespace Tools
  Public Class StringFunctions

    Public Shared Function ObjectToString(value As Object) As String
      If value Is Nothing Then
        Return Nothing
      Else
        Return value.ToString()
      End If
    End Function


    ''' <summary>
    ''' Tries suffixes from 1 upward and returns the first unused name. With "Item" and existing
    ''' {"Item1", "Item2"} the result is "Item3". The lookup is case-sensitive and the digits use
    ''' the invariant culture.
    ''' </summary>
    Public Shared Function GetIndexedName(name As String, existing As List(Of String)) As String

      If existing Is Nothing Then Throw New ArgumentNullException(NameOf(existing))
      Dim index As Integer
      Dim result As String

      Do
        index = index + 1
        result = name & index.ToString(M4App.InvariantCulture)
      Loop While existing.Contains(result)

      Return result
    End Function

    ''' <summary>
    ''' Runs the same search as GetIndexedName but returns the number, 3 in that example.
    ''' </summary>
    Public Shared Function GetNextIndex(name As String, existing As List(Of String)) As Integer
      If existing Is Nothing Then Throw New ArgumentNullException(NameOf(existing))
      Dim index As Integer
      Dim result As String

      Do
        index = index + 1
        result = name & index.ToString(M4App.InvariantCulture)
      Loop While existing.Contains(result)

      Return index
    End Function


    Public Shared Function CombinePath(path1 As String, path2 As String) As String
      Return CombinePath(New List(Of String) From {path1, path2})
    End Function

    Public Shared Function CombinePath(path1 As String, path2 As String, path3 As String) As String
      Return CombinePath(New List(Of String) From {path1, path2, path3})
    End Function

    ''' <summary>
    ''' Path.Combine restarts at any rooted fragment, so each fragment after the first loses one
    ''' leading "\" and then an "X:\" prefix. {"C:\data", "\sub", "D:\x"} becomes "C:\data\sub\x".
    ''' The caller's list is modified in place.
    ''' </summary>
    Public Shared Function CombinePath(pathes As List(Of String)) As String
      If pathes Is Nothing Then Throw New ArgumentNullException(NameOf(pathes))
      For incr As Integer = 0 To pathes.Count - 1
        If incr <> 0 Then
          'Clean up the directory
          If pathes(incr).Length > 0 AndAlso pathes(incr).Substring(0, 1) = "\" Then
            pathes(incr) = pathes(incr).Substring(1, pathes(incr).Length - 1)
          End If
          If pathes(incr).Length > 2 AndAlso pathes(incr).Substring(1, 2) = ":\" Then
            pathes(incr) = pathes(incr).Substring(3, pathes(incr).Length - 3)
          End If
        End If
      Next
      Return System.IO.Path.Combine(pathes.ToArray)
    End Function

    Public Shared Function ToPercentString(value As Decimal) As String
      ' Static: the format is cloned once, on the first call, so later changes to
      ' M4App.CurrentCulture are not reflected. A value of 0.256 shows as 26 with the culture's
      ' percent symbol.
      Static numbers As NumberFormatInfo = CType(M4App.CurrentCulture.Clone, CultureInfo).NumberFormat
      numbers.PercentDecimalDigits = 0
      Return value.ToString("P", numbers)
    End Function

  End Class
End Namespace
