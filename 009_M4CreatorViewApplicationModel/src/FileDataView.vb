' Builds a one-line display header that shows where a FileData item lives and keeps it current.
' The header is recomputed in the constructor and again on every PropertyChanged of the wrapped
' object. The Header change event is raised only when the resulting text actually differs.
Imports GALNOTIA
Imports GALNOTIA.ApplicationModel
Imports System.ComponentModel

Public Class FileDataView
  Implements INotifyPropertyChanged

  ''' <summary>
  ''' WithEvents is required by the Handles clause on OnFileDataPropertyChanged.
  ''' </summary>
  Private WithEvents _FileData As FileData

  Sub New(fileData As FileData)
    _FileData = fileData
    Call SetHeader()
  End Sub

  Public ReadOnly Property FileData As FileData
    Get
      Return _FileData
    End Get
  End Property

  Private Sub OnFileDataPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _FileData.PropertyChanged
    Call SetHeader()
  End Sub

  ''' <summary>
  ''' Sets the Header to show the file location: file name, HTTP address or "[none]".
  ''' </summary>
  Private Sub SetHeader()
    Dim fileNameAndPath As String
    ' FileName takes precedence: an HTTPAddress is shown only when FileName is empty, and "[none]"
    ' appears when both are empty.
    If _FileData.FileName <> "" Then
      fileNameAndPath = _FileData.FileName
      If fileNameAndPath <> "" Then
        ' The directory is combined first, then "[AppFolder]" is put in front for relative files.
        ' For example, FileName "a.txt", Directory "data" and IsRelative True yield "[AppFolder]"
        ' combined with "data" combined with "a.txt".
        If _FileData.Directory <> "" Then fileNameAndPath = Tools.StringFunctions.CombinePath(_FileData.Directory, fileNameAndPath)
        If _FileData.IsRelative Then fileNameAndPath = Tools.StringFunctions.CombinePath("[AppFolder]", fileNameAndPath)
      End If
    ElseIf _FileData.HTTPAddress <> "" Then
      fileNameAndPath = _FileData.HTTPAddress
    Else
      fileNameAndPath = "[none]"
    End If

    ' This comparison suppresses redundant notifications when an unrelated FileData property
    ' changes and the header text stays the same.
    If _Header <> fileNameAndPath Then
      _Header = fileNameAndPath
      RaisePropertyChanged("Header")
    End If
  End Sub

  Private _Header As String
  Public ReadOnly Property Header As String
    Get
      Return _Header
    End Get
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
