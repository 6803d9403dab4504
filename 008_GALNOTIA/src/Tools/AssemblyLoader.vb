' Loads assemblies by locator string, downloading them as bytes when given an https address and
' otherwise loading them from a file path, and caches each one by its exact locator text. A
' locator that differs only in spelling or case is loaded and cached again. All failures,
' including the rejection of plain http addresses, are wrapped in a StandardException that names
' the locator.
Option Strict On

Imports GALNOTIA.Exceptions

Namespace Tools
Public Class AssemblyLoader
    ''' <summary>
    ''' Cache keyed by the locator string exactly as passed in. An assembly is added only after it
    ''' has loaded successfully.
    ''' </summary>
    Private Shared loadedAssemblies As Dictionary(Of String, System.Reflection.Assembly) = New Dictionary(Of String, System.Reflection.Assembly)

    Public Shared Function LoadAssembly(ByVal assemblyLocater As String) As System.Reflection.Assembly
        If assemblyLocater = "" Then Throw New ArgumentNullException("assemblyLocater")
        Try
            If loadedAssemblies.ContainsKey(assemblyLocater) Then
                Return loadedAssemblies(assemblyLocater)
            Else
                Dim assembly As System.Reflection.Assembly
                ' Code is downloaded over https only, so it can't be changed on its way.
                If assemblyLocater.Length > 7 AndAlso assemblyLocater.Substring(0, 7).ToLower = "http://" Then
                    Throw New ArgumentException("A remote assembly must be given as an https address.", "assemblyLocater")
                ElseIf assemblyLocater.Length > 8 AndAlso assemblyLocater.Substring(0, 8).ToLower = "https://" Then
                    Using client As Net.WebClient = New Net.WebClient()
                        ' Assembly.Load(byte()) loads the downloaded image from memory, with no
                        ' file on disk behind it.
                        assembly = System.Reflection.Assembly.Load(client.DownloadData(assemblyLocater))
                    End Using
                Else
                    assembly = System.Reflection.Assembly.LoadFrom(assemblyLocater)
                End If
                ' Nothing is cached if a load throws, so a later call with the same locator tries
                ' again.
                loadedAssemblies.Add(assemblyLocater, assembly)
                Return assembly
            End If
        Catch ex As Exception
            Throw New StandardException("Exception in AssemblyLoader.LoadAssembly: " & _
                                        "Assembly: " & assemblyLocater & vbCrLf & ex.Message, ex)
        End Try
    End Function

End Class
End Namespace
