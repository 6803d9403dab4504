Option Strict On

Imports GALNOTIA.Exceptions

Namespace Tools
''' <summary>
''' Creates instances of T from a class name via reflection.
''' </summary>
Public Class ClassLoader(Of T)
    Public Function GetObject(ByVal classData As ApplicationModel.ClassData) As T
        If classData Is Nothing Then Throw New ArgumentNullException("classData")
        If classData.ClassName = "" Then Throw New ArgumentNullException("ClassName")
        Return GetObject(classData.AssemblyLocator, classData.ClassName)
    End Function

    Public Function GetObject(ByVal className As String) As T
        'Assume, that the assembly has the same name as the namespace
        Dim assemblyName = className.Split(New Char() {"."c})(0) & ".dll"
        assemblyName = StringFunctions.CombinePath(M4App.AppProperties.AppDirectory, assemblyName)
        Return GetObject(assemblyName, className)
    End Function

    Public Function GetObject(ByVal assemblyLocater As String,
                              ByVal className As String) As T
        If assemblyLocater = "" Then Throw New ArgumentNullException("assemblyLocater")
        If className = "" Then Throw New ArgumentNullException("className")
        ' Outside the Try, so load errors arrive as AssemblyLoader's StandardException without a
        ' second wrap.
        Dim assembly = AssemblyLoader.LoadAssembly(assemblyLocater)
        Try
            ' CreateInstance uses the parameterless constructor. A class that is not found, or a
            ' type that does not convert to T, is wrapped with the assembly and class names.
            Dim instance As Object = assembly.CreateInstance(className)
            If instance Is Nothing Then Throw New TypeLoadException("Class not found.")
            Return CType(instance, T)
        Catch ex As Exception
            Throw New StandardException("Exception in ClassLoader.GetObject: " & _
                                        "Assembly: " & assemblyLocater & " " & _
                                        "Class: " & className & vbCrLf & ex.Message, ex)
        End Try
    End Function

End Class
End Namespace
