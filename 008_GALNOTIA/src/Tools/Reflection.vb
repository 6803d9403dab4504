Namespace Tools
  Public Class Reflection

    ''' <summary>
    ''' Same as GetAssignableTypes, but baseType itself is left out of the result.
    ''' </summary>
    Public Shared Function GetImplementingTypes(baseType As Type) As List(Of Type)

      Dim excludedTypes As New List(Of Type)
      excludedTypes.Add(baseType)
      Return Reflection.GetAssignableTypes(baseType, excludedTypes)

    End Function

    Public Shared Function GetAssignableTypes(baseType As Type) As List(Of Type)
      Return Reflection.GetAssignableTypes(baseType, Nothing)
    End Function

    Public Shared Function GetAssignableTypes(baseType As Type, excludeTypes As List(Of Type)) As List(Of Type)

      Dim assignableTypes As New List(Of Type)
      Dim assemblyTypes() As Type

      If baseType Is Nothing Then Throw New ArgumentNullException(NameOf(baseType))

      'Loop trough all application Assemblies
      For Each assy As System.Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies

        ' Only assemblies not in the GAC that are already loaded into the AppDomain are searched.
        ' Assemblies loaded later are not seen.
        If assy.GlobalAssemblyCache Then

          'Skip .NET & third partz libraries

        Else
          'OWN LIBRARIES  -  Check for derived types
          assemblyTypes = assy.GetTypes

          For Each assemblyType As Type In assemblyTypes
            ' IsAssignableFrom also matches interfaces, abstract types and baseType itself, so
            ' callers needing instantiable types must filter further.
            If baseType.IsAssignableFrom(assemblyType) Then
              If excludeTypes IsNot Nothing AndAlso excludeTypes.Contains(assemblyType) Then
                'Skip excluded types
              Else
                'Yah! All checks passed, lets add it to the list
                assignableTypes.Add(assemblyType)
              End If
            End If
          Next
        End If
      Next

      'Return assignable types
      Return assignableTypes
    End Function


  End Class
End Namespace
