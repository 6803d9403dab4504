' Checks whether a class definition can be resolved by loading its assembly, finding the named
' type and testing it against RequiredType. Results are reported through Message and four status
' flags, NotDefined, NotTested, Passed and NotPassed, of which at most one is True. Test runs once
' from the constructor and may be called again later. A change of DefinedClassName on the wrapped
' object resets the status to NotTested or NotDefined instead of running the test again.
Imports GALNOTIA
Imports GALNOTIA.ApplicationModel
Imports System.ComponentModel

''' <summary>
''' View class of the ClassDefinition to provide view properties with change notification and test the defined class for assignability to RequiredType.
''' </summary>
Public Class ClassDefinitionView
  Implements INotifyPropertyChanged

  ''' <summary>
  ''' WithEvents lets the Handles clause on OnClassDefinitionPropertyChanged subscribe to the
  ''' wrapped object's PropertyChanged.
  ''' </summary>
  Private WithEvents _ClassDefinition As ClassDefinition

  Sub New(classDefinition As ClassDefinition)
    _ClassDefinition = classDefinition
    Call Test()
  End Sub

  ''' <summary>
  ''' The main ClassDefinition object.
  ''' </summary>
  Public ReadOnly Property ClassDefinition As ClassDefinition
    Get
      Return _ClassDefinition
    End Get
  End Property

  ''' <summary>
  ''' Updates the test status when the DefinedClassName property changes on the main object. 
  ''' </summary>
  Private Sub OnClassDefinitionPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _ClassDefinition.PropertyChanged
    ' Only DefinedClassName resets the status. Other property changes leave the last test result
    ' in place.
    Select Case e.PropertyName
      Case "DefinedClassName"
        If ClassDefinition.IsDefined Then
          Message = "Not tested."
          NotTested = True
        Else
          Message = "Not defined."
          NotDefined = True
        End If
    End Select
  End Sub

  ''' <summary>
  ''' The steps run in order and stop at the first one that fails: definition check, assembly load,
  ''' class name check, type lookup and assignability check. Each exit sets Message before the
  ''' matching flag, so a listener reacting to the flag finds the message already updated.
  ''' </summary>
  Public Sub Test()

    If Not ClassDefinition.DefinedClass.IsDefined Then
      Message = "Not defined."
      NotDefined = True
      Exit Sub
    End If

    Dim loadedType As Type
    Dim loadedAssembly As Reflection.Assembly
    Dim errorMessage As String

    Try
      loadedAssembly = Tools.AssemblyLoader.LoadAssembly(ClassDefinition.DefinedClass.AssemblyLocator)
    Catch ex As Exception
      errorMessage = "Could not load assembly " & ClassDefinition.DefinedClass.AssemblyLocator & "."
      errorMessage &= vbNewLine & vbNewLine & ex.Message
      Message = errorMessage
      NotPassed = True
      Exit Sub
    End Try

    Try
      If ClassDefinition.DefinedClass.ClassName = "" Then
        Message = "No class name defined."
        NotDefined = True
        Exit Sub
      End If
      ' Passing True makes a missing type throw, so it lands in the Catch below as NotPassed
      ' rather than yielding Nothing for IsAssignableFrom.
      loadedType = loadedAssembly.GetType(ClassDefinition.DefinedClass.ClassName, True)
      ' For example, if RequiredType is an interface and the loaded class implements it, the
      ' result is Passed. A type that does not implement it gives NotPassed.
      If ClassDefinition.RequiredType.IsAssignableFrom(loadedType) Then
        Message = "Type " & loadedType.ToString & " assignable to " & ClassDefinition.RequiredType.ToString & " was found."
        Passed = True
      Else
        Message = "Found type " & loadedType.ToString & " is not assignable " & ClassDefinition.RequiredType.ToString & "."
        NotPassed = True
      End If
    Catch ex As Exception
      errorMessage = "Could not get type " & ClassDefinition.DefinedClass.ClassName & "."
      ' The error text appends the library's FileLocator next to the class name so the user can
      ' see where the lookup was made.
      errorMessage &= vbNewLine & vbNewLine & "Loaded assembly: " & ClassDefinition.DefinedClass.Library.FileLocator
      errorMessage &= vbNewLine & vbNewLine & ex.Message
      Message = errorMessage
      NotPassed = True
    End Try

  End Sub

  Private _Message As String
  Public Property Message As String
    Get
      Return _Message
    End Get
    Set(value As String)
      ' Message raises its event on every assignment, even when the text is unchanged, unlike the
      ' flags below.
      _Message = value
      RaisePropertyChanged("Message")
    End Set
  End Property

  Private _NotDefined As Boolean
  Public Property NotDefined As Boolean
    Get
      Return _NotDefined
    End Get
    Set(value As Boolean)
      ' Setting a flag to True clears the other three through their own setters, and each of them
      ' raises its own change event. Setting a flag to False clears nothing else, so all four can
      ' end up False.
      If _NotDefined <> value Then
        _NotDefined = value
        If _NotDefined Then
          NotTested = False
          Passed = False
          NotPassed = False
        End If
        ' This event is raised after the other flags are cleared, so a listener sees the new flag
        ' with the rest already False.
        RaisePropertyChanged("NotDefined")
      End If
    End Set
  End Property

  Private _NotTested As Boolean
  Public Property NotTested As Boolean
    Get
      Return _NotTested
    End Get
    Set(value As Boolean)
      If _NotTested <> value Then
        _NotTested = value
        If _NotTested Then
          NotDefined = False
          Passed = False
          NotPassed = False
        End If
        RaisePropertyChanged("NotTested")
      End If
    End Set
  End Property

  Private _Passed As Boolean
  Public Property Passed As Boolean
    Get
      Return _Passed
    End Get
    Set(value As Boolean)
      If _Passed <> value Then
        _Passed = value
        If _Passed Then
          NotDefined = False
          NotTested = False
          NotPassed = False
        End If
        RaisePropertyChanged("Passed")
      End If
    End Set
  End Property

  Private _NotPassed As Boolean
  Public Property NotPassed As Boolean
    Get
      Return _NotPassed
    End Get
    Set(value As Boolean)
      If _NotPassed <> value Then
        _NotPassed = value
        If _NotPassed Then
          NotDefined = False
          NotTested = False
          Passed = False
        End If
        RaisePropertyChanged("NotPassed")
      End If
    End Set
  End Property


#Region "INotifyPropertyChanged"     ' ========================================================================================================

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  ''' <summary>
  ''' Raises Event PropertyChanged.
  ''' </summary>
  ''' <remarks>Upon a change of a property value this method must be called  to inform all handler functions.</remarks>
  Protected Overridable Sub RaisePropertyChanged(ByVal propertyName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
  End Sub

#End Region

End Class
