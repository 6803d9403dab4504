' Holds runtime facts about the running application and exposes them for data binding. The
' settable values raise PropertyChanged. The read-only directory, name and machine values are read
' afresh on each access and never announce changes.
Imports System.ComponentModel
Imports GALNOTIA.My.Resources
Imports GALNOTIA.Tools
Imports GALNOTIA.Tools.StringFunctions
Imports Newtonsoft.Json

Namespace ApplicationModel

Public Class AppProperties
   Implements INotifyPropertyChanged
   Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

   Private Sub RaisePropertyChanged(ByVal propertyName As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
   End Sub

   Public ReadOnly Property AppDirectory As String
      Get
         Return My.Application.Info.DirectoryPath
      End Get
   End Property

   Public ReadOnly Property AppName As String
      Get
         ' An empty or missing configured name falls back to the fixed label below.
         If M4App.AppSettings.AppName = "" Then
            Return "M4 Application"
         End If
         Return M4App.AppSettings.AppName
      End Get
   End Property

   Public ReadOnly Property MachineName As String
      Get
         Return System.Environment.MachineName
      End Get
   End Property

   Private _AssemblyVersion As Version
   Public Property AssemblyVersion As Version
      Get
         Return _AssemblyVersion
      End Get
      Set(value As Version)
         _AssemblyVersion = value
         ' Version is derived from AssemblyVersion, so both names are announced.
         RaisePropertyChanged("Version")
         RaisePropertyChanged("AssemblyVersion")
      End Set
   End Property

   Public ReadOnly Property Version As String
      Get
         If _AssemblyVersion Is Nothing Then Return "0.0.0.0"
         Return _AssemblyVersion.ToString
      End Get
   End Property

   ''' <summary>
   ''' Initial status text, shown until a caller sets a process name.
   ''' </summary>
   Private _CurrentProcess As String = "Starting"
   Public Property CurrentProcess As String
      Get
         Return _CurrentProcess
      End Get
      Set(value As String)
         _CurrentProcess = value
         RaisePropertyChanged("CurrentProcess")
      End Set
   End Property
End Class

End Namespace
