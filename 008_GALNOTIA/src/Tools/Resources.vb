' Reads values from a pluggable resource source. The concrete source type comes from
' ImplementationType and is instantiated on the first lookup; that same instance then serves every
' later call. Each getter asks the instance for a key and turns failures into a default value or
' Nothing rather than an exception. Argument checks placed before a Try are the exception to this.
' The GetString overloads add key fallback, placeholder substitution and [NewLine] expansion.
Namespace Tools
  Public Class Resources

    ''' <summary>
    ''' Must name a type implementing IResource with a parameterless constructor before the first
    ''' lookup. Changing it after the instance exists has no effect.
    ''' </summary>
    Public Shared Property ImplementationType As Type

    Private Shared _Instance As IResource

    Private Shared Function Instance() As IResource
      If _Instance Is Nothing Then
        ' If ImplementationType is unset this creation fails, and the getters, which all call
        ' Instance inside a Try, return their defaults.
        _Instance = Activator.CreateInstance(ImplementationType)
      End If

      Return _Instance
    End Function

    Public Shared Function GetResource(key As String) As Object
      Dim res As Object
      If key Is Nothing Then Throw New ArgumentNullException(NameOf(key))

      Try
        res = Instance().FindResource(key)

      Catch ex As Exception
        res = Nothing
      End Try

      Return res
    End Function

    ''' <summary>
    ''' A value is returned only when the stored resource is already a Double. An Integer 5, the
    ''' string "5" and a missing key all yield Nothing.
    ''' </summary>
    Public Shared Function GetDouble(key As String) As Double?
      Dim resource As Object
      Dim isDouble As Boolean

      Try
        resource = Instance().FindResource(key)
        isDouble = TypeOf resource Is Double

        If isDouble Then
          Return CDbl(resource)
        Else
          Return Nothing
        End If


      Catch ex As Exception
        Return Nothing
      End Try

    End Function

    Public Shared Function GetString(key As String) As String
      If key Is Nothing Then Throw New ArgumentNullException(NameOf(key))
      ' Using the key as the fallback means a missing entry shows its key text instead of an empty
      ' string.
      Return GetString(key, key)
    End Function

    Public Shared Function GetString(key As String, defaultValue As String) As String
      Dim val As Object

      Try
        val = Instance().FindResource(key)
        If val Is Nothing Then
          Return defaultValue
        Else
          Return val.ToString
        End If
      Catch ex As Exception
        Return defaultValue
      End Try

    End Function

    Public Shared Function GetString(key As String, replaceKey As String, replaceValue As String) As String
      If key Is Nothing Then Throw New ArgumentNullException(NameOf(key))
      Return GetString(key, replaceKey, replaceValue, key)
    End Function

    Public Shared Function GetString(key As String, replaceKey As String, replaceValue As String, defaultValue As String) As String
      Dim val As Object
      Dim result As String

      Try
        ' Because this check sits inside the Try, a null key is caught below and returns the
        ' caller's defaultValue unnormalised.
        If key Is Nothing Then Throw New ArgumentNullException(NameOf(key))
        If defaultValue Is Nothing Then defaultValue = ""
        If replaceKey Is Nothing Then replaceKey = ""
        If replaceValue Is Nothing Then replaceValue = ""

        val = Instance().FindResource(key)
        If val IsNot Nothing Then
          result = val.ToString
        Else
          result = defaultValue
        End If

        ' An empty replaceKey skips substitution. Example: "Hello {0}[NewLine] bye" with "{0}" and
        ' "Ann" becomes "Hello Ann", a line break, then "bye". "[NewLine] " with its trailing
        ' space is replaced first, so no space follows the break.
        If replaceKey <> "" Then result = result.Replace(replaceKey, replaceValue)
        If result.Contains("[NewLine]") Then
          result = result.Replace("[NewLine] ", vbNewLine)
          result = result.Replace("[NewLine]", vbNewLine)
        End If

        'Return with replacements done
        Return result

      Catch ex As Exception
        Return defaultValue
      End Try
    End Function

    Public Shared Function GetString(key As String, replacePairs As Dictionary(Of String, String)) As String
      If key Is Nothing Then Throw New ArgumentNullException(NameOf(key))
      If replacePairs Is Nothing Then Throw New ArgumentNullException(NameOf(replacePairs))
      Return GetString(key, replacePairs, key)
    End Function

    Public Shared Function GetString(key As String, replacePairs As Dictionary(Of String, String), defaultValue As String) As String
      Dim val As Object
      Dim result As String

      Try
        If replacePairs Is Nothing Then Throw New ArgumentNullException(NameOf(replacePairs))
        If defaultValue Is Nothing Then defaultValue = ""

        val = Instance().FindResource(key)
        If val Is Nothing Then
          result = defaultValue
        Else
          result = val.ToString
        End If

        If replacePairs IsNot Nothing Then
          ' Pairs are applied in the dictionary's enumeration order, each to the previous output.
          ' Text inserted by one pair can therefore be matched by a later key.
          For Each pair As KeyValuePair(Of String, String) In replacePairs
            result = result.Replace(pair.Key, pair.Value)
          Next

          If result.Contains("[NewLine]") Then
            result = result.Replace("[NewLine] ", vbNewLine)
            result = result.Replace("[NewLine]", vbNewLine)
          End If
        End If

        'Return with replacements done
        Return result

      Catch ex As Exception
        Return defaultValue
      End Try
    End Function

  End Class
End Namespace
