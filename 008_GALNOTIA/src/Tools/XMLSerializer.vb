' Converts objects of type T to and from XML with DataContractSerializer, through strings and
' files, and deep-copies them by a round trip. Each serializer gets an XMLTypeResolver. The
' resolver is built from libraryInfo when a non-empty dictionary is given and without arguments
' otherwise. Path overloads resolve Relative paths against the application directory and then
' delegate to one worker per operation.
Imports GALNOTIA.ApplicationModel
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Xml

Namespace Tools
  Public Class XMLSerializer(Of T)

    Public Function GetXML([object] As T) As String
      Return GetXML([object], GetType(T))
    End Function

    Public Function GetXML([object] As T, libraryInfo As Dictionary(Of String, LibraryInfoItem)) As String
      Return GetXML([object], GetType(T), libraryInfo)
    End Function


    ''' <summary>
    ''' Passing a base or interface type serializes the object under that type's contract instead of
    ''' T's.
    ''' </summary>
    Public Function GetXML([object] As T, type As Type) As String
      Return GetXML([object], type, Nothing)
    End Function
    Public Function GetXML([object] As T, type As Type, libraryInfo As Dictionary(Of String, LibraryInfoItem)) As String

      Dim stringWriter As New System.IO.StringWriter()
      Dim serializer As DataContractSerializer

      If libraryInfo Is Nothing OrElse libraryInfo.Count = 0 Then
        ' The arguments mean: no extra known types, no cap on graph size, extension data kept, and
        ' references not preserved. With references not preserved, a shared object is written once
        ' per reference and cyclic graphs cannot be serialized.
        serializer = New DataContractSerializer(type, Nothing, Integer.MaxValue, False, False, Nothing, New XMLTypeResolver)
      Else
        serializer = New DataContractSerializer(type, Nothing, Integer.MaxValue, False, False, Nothing, New XMLTypeResolver(libraryInfo))
      End If


      ' Disposing the writer flushes its output into stringWriter, which must happen before the
      ' builder is read.
      Using xmlWriter As New System.Xml.XmlTextWriter(stringWriter) With {.Formatting = Formatting.Indented}
        serializer.WriteObject(xmlWriter, [object])
      End Using

      Return stringWriter.GetStringBuilder().ToString()
    End Function


    Public Function GetObject(xml As String) As T
      Return GetObject(xml, Nothing)
    End Function

    Public Function GetObject(xml As String, libraryInfo As Dictionary(Of String, LibraryInfoItem)) As T

      Dim serializer As DataContractSerializer
      If libraryInfo Is Nothing OrElse libraryInfo.Count = 0 Then
        serializer = New DataContractSerializer(GetType(T), Nothing, Integer.MaxValue, False, False, Nothing, New XMLTypeResolver)
      Else
        serializer = New DataContractSerializer(GetType(T), Nothing, Integer.MaxValue, False, False, Nothing, New XMLTypeResolver(libraryInfo))
      End If

      ' With DTD processing prohibited, input containing a document type declaration is rejected
      ' rather than parsed.
      Using xmlReader As System.Xml.XmlReader = New XmlTextReader(New StringReader(xml)) With {.DtdProcessing = DtdProcessing.Prohibit}
        Return serializer.ReadObject(xmlReader)
      End Using

    End Function


    Public Function Clone([object] As T) As T
      Return Clone([object], Nothing)
    End Function

    ''' <summary>
    ''' Only data-contract members survive the round trip, and shared references inside the graph
    ''' become separate copies. The same libraryInfo is used in both directions.
    ''' </summary>
    Public Function Clone([object] As T, libraryInfo As Dictionary(Of String, LibraryInfoItem)) As T
      Dim xml As String
      Dim result As T

      If libraryInfo Is Nothing OrElse libraryInfo.Count = 0 Then
        xml = GetXML([object])
        result = GetObject(xml)
      Else
        xml = GetXML([object], libraryInfo)
        result = GetObject(xml, libraryInfo)
      End If

      Return result
    End Function

    Public Function GetObjectFromFile(filePathAndName As String) As T
      Return GetObjectFromFile(filePathAndName, "", PathType.Absolute)
    End Function

    Public Function GetObjectFromFile(fileName As String, path As String, pathType As PathType) As T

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

      Dim strmReader As FileStream = New FileStream(filePathAndName, FileMode.Open, FileAccess.Read, FileShare.Read)
      Dim xmlReader As XmlDictionaryReader = Nothing
      Try
        xmlReader = XmlDictionaryReader.CreateTextReader(strmReader, New XmlDictionaryReaderQuotas())

        ' This path always uses the resolver without library information and default reader
        ' quotas. Passing True to ReadObject requires the root element to match T's contract name.
        Dim serializer As New DataContractSerializer(GetType(T), Nothing, Integer.MaxValue, False, False, Nothing, New XMLTypeResolver)

        Dim returnObject As T = serializer.ReadObject(xmlReader, True)

        'Return object
        Return returnObject
      Finally
        ' Both the reader and the stream are closed whether or not reading succeeds, releasing the
        ' file.
        If xmlReader IsNot Nothing Then xmlReader.Close()
        strmReader.Close()
      End Try

    End Function

    Public Sub WriteObjectToFile(fileName As String, [object] As T)
      ' The bare file name lands directly in the application directory, passed as an absolute
      ' directory.
      WriteObjectToFile(fileName, M4App.AppProperties.AppDirectory, PathType.Absolute, [object], Nothing)
    End Sub

    Public Sub WriteObjectToFile(fileNameWithPath As String, pathType As PathType, [object] As T)
      ' The full path is split into name and directory. With Relative, that directory is then
      ' resolved under the application directory.
      WriteObjectToFile(System.IO.Path.GetFileName(fileNameWithPath),
                        System.IO.Path.GetDirectoryName(fileNameWithPath), pathType, [object], Nothing)
    End Sub

    Public Sub WriteObjectToFile(fileName As String, path As String, pathType As PathType, [object] As T)
      WriteObjectToFile(fileName, path, pathType, [object], Nothing)
    End Sub

    Public Sub WriteObjectToFile(fileName As String, [object] As T, libraryInfo As Dictionary(Of String, LibraryInfoItem))
      WriteObjectToFile(fileName, M4App.AppProperties.AppDirectory, PathType.Absolute, [object], libraryInfo)
    End Sub

    Public Sub WriteObjectToFile(fileNameWithPath As String, pathType As PathType, [object] As T, libraryInfo As Dictionary(Of String, LibraryInfoItem))
      WriteObjectToFile(System.IO.Path.GetFileName(fileNameWithPath),
                        System.IO.Path.GetDirectoryName(fileNameWithPath), pathType, [object], libraryInfo)
    End Sub

    Public Sub WriteObjectToFile(fileName As String, path As String, pathType As PathType, [object] As T, libraryInfo As Dictionary(Of String, LibraryInfoItem))

      Dim filePathAndName As String = ""

      Select Case pathType
        Case PathType.Absolute
          filePathAndName = path
        Case PathType.Relative
          filePathAndName = IO.Path.Combine(M4App.AppProperties.AppDirectory, path)
      End Select

      ' Missing directories, including intermediate ones, are created before writing.
      ' XmlWriter.Create then replaces any existing file with the same name.
      If Not IO.Directory.Exists(filePathAndName) Then
        IO.Directory.CreateDirectory(filePathAndName)
      End If

      filePathAndName = IO.Path.Combine(filePathAndName, fileName)

      Dim serializer As DataContractSerializer

      Dim settings As New XmlWriterSettings()
      If libraryInfo Is Nothing OrElse libraryInfo.Count = 0 Then
        serializer = New DataContractSerializer(GetType(T), Nothing, Integer.MaxValue, False, False, Nothing, New XMLTypeResolver)
      Else
        serializer = New DataContractSerializer(GetType(T), Nothing, Integer.MaxValue, False, False, Nothing, New XMLTypeResolver(libraryInfo))
      End If
      settings.Indent = True
      settings.NewLineHandling = NewLineHandling.Replace

      Dim writer As XmlWriter = XmlWriter.Create(filePathAndName, settings)

      Try
        'Write information to XML file
        serializer.WriteObject(writer, [object])
      Finally
        ' Closing in Finally flushes and releases the file even when WriteObject throws, which can
        ' leave a partial file behind.
        writer.Close()
      End Try

    End Sub

  End Class
End Namespace
