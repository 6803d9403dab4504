' Data contract resolver that defers to the known-type resolver and, when that cannot map a name,
' loads the type itself. The full type name is the last segment of the XML namespace joined to the
' type name. It is looked up in the optional libraryInfo map for an assembly locator, or else
' turned into a DLL file name in the application directory. Map entries that are used get flagged
' InUse.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Xml
Imports GALNOTIA.ApplicationModel

Namespace Tools
    Public Class XMLTypeResolver
        Inherits DataContractResolver

        Public Sub New()

        End Sub

        Public Sub New(libraryInfo As Dictionary(Of String, LibraryInfoItem))
            Me.libraryInfo = libraryInfo
        End Sub

        ''' <summary>
        ''' Full type name to library entry; it stays Nothing with the parameterless constructor,
        ''' leaving only the file-name fallback.
        ''' </summary>
        Private libraryInfo As Dictionary(Of String, LibraryInfoItem)

        Public Overrides Function TryResolveType(type As Type, declaredType As Type, knownTypeResolver As System.Runtime.Serialization.DataContractResolver, ByRef typeName As System.Xml.XmlDictionaryString, ByRef typeNamespace As System.Xml.XmlDictionaryString) As Boolean
            If knownTypeResolver Is Nothing Then
                Throw New ArgumentNullException("knownTypeResolver")
            End If
            ' Serialization keeps the known-type resolver's names unchanged; Nothing is passed as
            ' that resolver's own fallback.
            Return knownTypeResolver.TryResolveType(type, declaredType, Nothing, typeName, typeNamespace)
        End Function

        Public Overrides Function ResolveName(typeName As String, typeNamespace As String, declaredType As Type, knownTypeResolver As System.Runtime.Serialization.DataContractResolver) As Type
            If knownTypeResolver Is Nothing Then
                Throw New ArgumentNullException("knownTypeResolver")
            End If
            ' Known types win; the loading path below runs only when this returns Nothing.
            Dim returnType As Type = knownTypeResolver.ResolveName(typeName, typeNamespace, declaredType, Nothing)
            If returnType Is Nothing Then
                If typeNamespace Is Nothing Then
                    Throw New ArgumentNullException("typeNamespace")
                End If
                ' Example: namespace a/b/Lib.Sub with name Item gives lastLevel Lib.Sub and
                ' fullTypeName Lib.Sub.Item.
                Dim stringArray = typeNamespace.Split("/"c)
                Dim lastLevel = stringArray(stringArray.Length - 1)
                Dim assemblyName As String
                Dim fullTypeName = lastLevel & "." & typeName
                If libraryInfo IsNot Nothing AndAlso libraryInfo.ContainsKey(fullTypeName) Then
                    assemblyName = libraryInfo(fullTypeName).AssemblyLocater
                    ' Marks the library entry as used by this resolution.
                    libraryInfo(fullTypeName).InUse = True
                Else
                    ' In the example, the first dotted part Lib becomes Lib.dll, which is then
                    ' combined with the application directory.
                    assemblyName = lastLevel.Split("."c)(0) & ".dll"
                    assemblyName = System.IO.Path.Combine(M4App.AppProperties.AppDirectory, assemblyName)
                End If
                Dim typeAssembly = AssemblyLoader.LoadAssembly(assemblyName)
                ' A missing assembly is logged, and resolution returns Nothing instead of
                ' throwing.
                If typeAssembly Is Nothing Then
                    LogManager.LogException("Error: Expected Assembly """ & assemblyName & """ not found.")
                    Return Nothing
                End If
                returnType = typeAssembly.GetType(fullTypeName)
                ' A missing type is logged too, and returnType stays Nothing for the caller.
                If returnType Is Nothing Then
                    LogManager.LogException("Type """ & typeName & """ not found in Assembly """ & assemblyName & """.")
                End If
            End If
            Return returnType
        End Function

    End Class
End Namespace
