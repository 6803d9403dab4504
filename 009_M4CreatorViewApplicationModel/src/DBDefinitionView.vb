Imports GALNOTIA
Imports GALNOTIA.ApplicationModel
Imports System.Collections.ObjectModel
Imports System.ComponentModel

''' <summary>
''' Lets the user pick a DBDefinition and writes the chosen Guid back into the DBDefinitionInfo.
''' </summary>
Public Class DBDefinitionView
  Implements INotifyPropertyChanged

  Private definitionInfo As DBDefinitionInfo
  ''' <summary>
  ''' [Constructor] Initializes the DBDefinitionView object. Sets SelectedDefinition.
  ''' </summary>
  ''' <param name="info">The DBDefinitionInfo object, for which the view provides the properties.</param>
  Public Sub New(info As DBDefinitionInfo)
    If info Is Nothing Then Throw New ArgumentNullException("info")
    definitionInfo = info
    ' Goes through the setter, so DefinitionGuid is rewritten from info.DBDefinition, or cleared
    ' when that is Nothing.
    SelectedDefinition = info.DBDefinition
  End Sub

  ''' <summary>
  ''' Provides the collection of all DBDefinition objects.
  ''' </summary>
  ''' <value>DBDefinition collection.</value>
  Public ReadOnly Property Definitions As ObservableCollection(Of DBDefinition)
    Get
      Return M4App.CompleteDBDefinitions
    End Get
  End Property

  ''' <summary>
  ''' The selected DBDefinition object. PropertyChanged is raised each time the SelectedDefinition is set or set to nothing.
  ''' </summary>
  ''' <value>DBDefinition object.</value>
  Private _SelectedDefinition As DBDefinition
  Public Property SelectedDefinition As DBDefinition
    Get
      Return _SelectedDefinition
    End Get
    Set(value As DBDefinition)
      Try
        ' TypeOf is False for Nothing, so clearing the selection also clears DefinitionGuid.
        If TypeOf value Is DBDefinition Then
          _SelectedDefinition = value
          definitionInfo.DefinitionGuid = _SelectedDefinition.Guid
        Else
          _SelectedDefinition = Nothing
          definitionInfo.DefinitionGuid = Nothing
        End If
        ' Raised on every set, even with the same value.
        RaisePropertyChanged("SelectedDefinition")
      Catch ex As Exception
        ' Any failure while storing the Guid is rethrown as StandardException carrying only the
        ' original message text.
        Throw New Exceptions.StandardException("Exception Setting SelectedDefinition: " & ex.Message)
      End Try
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
