' View models for an options screen and a database-definition picker, with each class reading and
' writing shared application state through M4App. OptionsView picks the language file that matches
' the stored user language key, falls back to "EN", and writes every later selection back to the
' user settings. DBDefinitionSelectorView keeps one DBDefinitionView for each entry in
' M4App.CompleteDBDefinitions, and calls Release on a view before dropping it. Each
' DBDefinitionView wraps one DBDefinition, exposes its commands, and turns the definition's
' IsComplete and TestResult into a description, details text and a brush key. It re-raises change
' notifications whenever those two definition properties change.
Imports System.Collections.ObjectModel
Imports GALNOTIA
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.DBInterface
Imports M4View.Common
Imports M4View.Messaging
Imports GALNOTIA.Tools

Namespace Main

   ''' <summary>
   ''' View model for options interface
   ''' </summary>
   Public Class OptionsView
      Implements System.ComponentModel.INotifyPropertyChanged

      Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler _
         Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
      Protected Sub RaisePropertyChanged(ByVal propertyName As String)
         RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
      End Sub

      Public Sub New()
         ' The loop does not stop at the first hit, so if several files share the stored key, the
         ' last one wins. Assigning SelectedLanguage runs the setter, which writes the key back to
         ' the user settings.
         For Each LanguageFile As LanguageFile In Languages
            If LanguageFile.LanguageKey = M4App.UserSettings.LanguageKey Then
               Me.SelectedLanguage = LanguageFile
            End If
         Next
         ' If the stored key matches no file, "EN" is selected and becomes the stored key. If no
         ' "EN" file exists either, SelectedLanguage stays Nothing, and the setter is never called
         ' with Nothing.
         If Me.SelectedLanguage Is Nothing Then
            For Each LanguageFile As LanguageFile In Languages
               If LanguageFile.LanguageKey = "EN" Then
                  Me.SelectedLanguage = LanguageFile
               End If
            Next
         End If
      End Sub

      Public ReadOnly Property Languages As LanguageFiles
         Get
            Return M4App.LanguageFiles
         End Get
      End Property

      Private _SelectedLanguage As LanguageFile
      Public Property SelectedLanguage As LanguageFile
         Get
            Return _SelectedLanguage
         End Get
         Set(value As LanguageFile)
            ' Rejecting Nothing means the user setting is only ever written from a real language
            ' file.
            If value Is Nothing Then Throw New ArgumentNullException("value")
            _SelectedLanguage = value
            ' The key is persisted before the change is announced, so listeners see settings that
            ' already match the new selection.
            M4App.UserSettings.SetLanguageKey(_SelectedLanguage.LanguageKey)
            RaisePropertyChanged("SelectedLanguage")
         End Set
      End Property

      Public ReadOnly Property UserSettings As UserSettings
         Get
            Return M4App.UserSettings
         End Get
      End Property

   End Class

   ''' <summary>
   ''' View model for selection and configuration of a database definition
   ''' </summary>
   Public Class DBDefinitionSelectorView
      Implements System.ComponentModel.INotifyPropertyChanged

      Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler _
         Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
      Protected Sub RaisePropertyChanged(ByVal propertyName As String)
         RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
      End Sub

      Public Sub New()
         ' Existing definitions are wrapped first, and only then is the collection watched, so
         ' later changes are applied one by one rather than by rebuilding.
         For Each d In M4App.CompleteDBDefinitions
            AddDBDefinitionView(d)
         Next
         AddHandler M4App.CompleteDBDefinitions.CollectionChanged, AddressOf OnCompleteDBDefinitionsCollectionChanged
      End Sub

      Private Sub OnCompleteDBDefinitionsCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
         ' Matches are gathered first because removing from DBDefinitionViews while enumerating it
         ' would throw.
         Dim RemoveList As New List(Of DBDefinitionView)
         If e.OldItems IsNot Nothing Then
            For Each oldItem As DBDefinition In e.OldItems
               For Each definitionView In Me.DBDefinitionViews
                  ' Views are matched by reference, so every view wrapping the removed definition
                  ' is found, including duplicates.
                  If definitionView.DBDefinition Is oldItem Then
                     RemoveList.Add(definitionView)
                  End If
               Next
            Next
            For Each definitionView In RemoveList
               ' Release comes before removal so the dropped view no longer receives
               ' M4App.DBDefinitionChanged; otherwise it would stay subscribed and keep updating
               ' its command.
               definitionView.Release()
               DBDefinitionViews.Remove(definitionView)
            Next
         End If
         ' Removals run before additions, so a Replace event, which carries both old and new
         ' items, swaps the views in place. A Reset event carries neither, so it leaves this list
         ' unchanged.
         If e.NewItems IsNot Nothing Then
            For Each newItem As DBDefinition In e.NewItems
               AddDBDefinitionView(newItem)
            Next
         End If
      End Sub

      Private Sub AddDBDefinitionView(ByVal dbDefinition As DBDefinition)
         Dim dbDefinitionView As New DBDefinitionView(dbDefinition)
         DBDefinitionViews.Add(dbDefinitionView)
      End Sub

      Private _DBDefinitionViews As ObservableCollection(Of DBDefinitionView)
      Public ReadOnly Property DBDefinitionViews As ObservableCollection(Of DBDefinitionView)
         Get
            ' The collection is created lazily on first access, which the constructor relies on
            ' when it adds the first views.
            If _DBDefinitionViews Is Nothing Then
               _DBDefinitionViews = New ObservableCollection(Of DBDefinitionView)
            End If
            Return _DBDefinitionViews
         End Get
      End Property

      Private _SelectedDBDefinitionView As DBDefinitionView
      Public Property SelectedDBDefinitionView As DBDefinitionView
         Get
            Return _SelectedDBDefinitionView
         End Get
         Set(value As DBDefinitionView)
            ' No PropertyChanged is raised here, so only the binding that wrote the value learns
            ' about the new selection.
            _SelectedDBDefinitionView = value
         End Set
      End Property

   End Class

   ''' <summary>
   ''' View model for a database definition
   ''' </summary>
   Public Class DBDefinitionView
      Implements System.ComponentModel.INotifyPropertyChanged

      Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler _
         Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
      Protected Sub RaisePropertyChanged(ByVal propertyName As String)
         RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
      End Sub

      Public Sub New(dbDefinition As DBDefinition)
         ' All commands exist before the call that sets IsEnabled on SetM4AppDBDefinitionCommand.
         ' _DBDefinition is assigned first as well, because that check reads both.
         TestConnectionCommand = New CommandView(AddressOf OnTestConnection)
         CreateConnectionStringCommand = New CommandView(AddressOf OnCreateConnectionStringCommand)
         CopyConnectionStringCommand = New CommandView(AddressOf OnCopyConnectionStringCommand)
         ShowTestDetailsCommand = New CommandView(AddressOf OnShowTestDetails)
         SetM4AppDBDefinitionCommand = New CommandView(AddressOf OnSetM4AppDBDefinition)
         _DBDefinition = dbDefinition
         ' This application-wide subscription keeps the view reachable until Release removes it.
         AddHandler M4App.DBDefinitionChanged, AddressOf OnM4ADBDefinitionChanged
         OnCanSetM4AppDBDefinitionChanged()
      End Sub

      Private Sub OnM4ADBDefinitionChanged()
         OnCanSetM4AppDBDefinitionChanged()
      End Sub

      ''' <summary>
      ''' Called when a list drops this view, so the application-wide event no longer holds it.
      ''' </summary>
      Public Sub Release()
         RemoveHandler M4App.DBDefinitionChanged, AddressOf OnM4ADBDefinitionChanged
      End Sub

      ''' <summary>
      ''' WithEvents together with the Handles clause below means assigning this field attaches
      ''' OnDefinitionPropertyChanged without an explicit AddHandler.
      ''' </summary>
      Private WithEvents _DBDefinition As DBDefinition
      Public ReadOnly Property DBDefinition As DBDefinition
         Get
            Return _DBDefinition
         End Get
      End Property

      Private Sub OnDefinitionPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _DBDefinition.PropertyChanged
         ' Each definition property is mapped to the view properties derived from it, and other
         ' names are ignored. IsComplete does not refresh ResultDetails or HasDetails because
         ' those read only TestResult.
         Select Case e.PropertyName
            Case "TestResult"
               RaisePropertyChanged("ResultDescription")
               RaisePropertyChanged("ResultDetails")
               RaisePropertyChanged("HasDetails")
               RaisePropertyChanged("StatusColor")
            Case "IsComplete"
               RaisePropertyChanged("ResultDescription")
               RaisePropertyChanged("StatusColor")
               OnCanSetM4AppDBDefinitionChanged()
         End Select
      End Sub

      Private _TestConnectionCommand As CommandView
      Public Property TestConnectionCommand As CommandView
         Get
            Return _TestConnectionCommand
         End Get
         Set(value As CommandView)
            _TestConnectionCommand = value
         End Set
      End Property

      Public Sub OnTestConnection(ByVal parameter As Object)
         Try
            TestConnection()
         Catch ex As Exception
            MessageView.Show("Exception in DBDefinitionView.OnTestConnection:" & vbCrLf & ex.Message, ex)
         End Try
      End Sub

      Public Sub TestConnection()
         Try
            ' An incomplete definition gets its result cleared, so a stale result cannot show once
            ' the definition becomes complete again.
            If DBDefinition.IsComplete Then
               Dim DBAdapter As IDBAdapter = M4App.GetDBAdapter(DBDefinition)
               DBDefinition.TestResult = DBAdapter.Test()
            Else
               DBDefinition.TestResult = Nothing
            End If
         Catch ex As Exception
            ' Any failure in creating or running the adapter becomes a NotPassed result, so it
            ' shows as a red status instead of propagating to the caller.
            DBDefinition.TestResult = New TestResult(TestResultType.NotPassed, Resources.GetString("ExprDatabaseAdapterCreationFailed"), ex.Message)
         End Try
      End Sub

      Public ReadOnly Property ResultDescription As String
         Get
            ' For example, a complete definition whose test returned NotPassed shows
            ' TestResult.Description here and maps to "RedLightBrush" in StatusColor.
            If Not DBDefinition.IsComplete Then
               Return Resources.GetString("ExprIncompleteConnectionProperties")
            Else
               If DBDefinition.TestResult Is Nothing Then
                  Return Resources.GetString("ExprConnectionNotTested")
               Else
                  Return DBDefinition.TestResult.Description
               End If
            End If
         End Get
      End Property

      ''' <summary>
      ''' Returns the key of a brush resource, not a brush. No result and a NotFound result both
      ''' map to orange. An unknown enum value throws.
      ''' </summary>
      Public ReadOnly Property StatusColor As String
         Get
            ' Incompleteness is checked first, so even a stored result shows the blurred brush
            ' until the definition is complete.
            If Not DBDefinition.IsComplete Then
               Return "BlurredBrush"
            Else
               If DBDefinition.TestResult Is Nothing Then
                  Return "OrangeLightBrush"
               Else
                  Select Case DBDefinition.TestResult.Result
                     Case TestResultType.NotFound
                        Return "OrangeLightBrush"
                     Case TestResultType.NotPassed
                        Return "RedLightBrush"
                     Case TestResultType.Passed
                        Return "GreenLightBrush"
                     Case Else
                        Throw New ApplicationException("Unexpected type for TestResult.Result: " + DBDefinition.TestResult.Result.ToString)
                  End Select
               End If
            End If
         End Get
      End Property

      Public ReadOnly Property ResultDetails As String
         Get
            ' This ignores IsComplete, so any stored result still yields text. With Details empty,
            ' the text is only the single "Test date:" line.
            If DBDefinition.TestResult Is Nothing Then
               Return ""
            Else
               Dim result As String = "Test date: " & DBDefinition.TestResult.TestDate.ToString(M4App.CurrentCulture)
               ' VB string comparison treats Nothing as empty, so a Details of Nothing also skips
               ' the extra line.
               If DBDefinition.TestResult.Details <> "" Then
                  result += vbCrLf
                  result += DBDefinition.TestResult.Details
               End If
               Return result
            End If
         End Get
      End Property

      Public ReadOnly Property HasDetails As Boolean
         Get
            ' True for any stored result, even one with no Details, because ResultDetails then
            ' still holds the test date.
            If DBDefinition.TestResult Is Nothing Then
               Return False
            Else
               Return True
            End If
         End Get
      End Property

      Private _CreateConnectionStringCommand As CommandView
      Public Property CreateConnectionStringCommand As CommandView
         Get
            Return _CreateConnectionStringCommand
         End Get
         Set(value As CommandView)
            _CreateConnectionStringCommand = value
         End Set
      End Property

      Public Sub OnCreateConnectionStringCommand(ByVal parameter As Object)
         Try
            DBDefinition.SetCustomConnectionString()
         Catch ex As Exception
            MessageView.Show("Exception in DBDefinitionView.OnCreateConnectionStringCommand:" & vbCrLf & ex.Message, ex)
         End Try
      End Sub

      Private _CopyConnectionStringCommand As CommandView
      Public Property CopyConnectionStringCommand As CommandView
         Get
            Return _CopyConnectionStringCommand
         End Get
         Set(value As CommandView)
            _CopyConnectionStringCommand = value
         End Set
      End Property

      Public Sub OnCopyConnectionStringCommand(ByVal parameter As Object)
         Try
            ' The current CustomConnectionString is copied as it is, and an empty value is not
            ' checked for.
            ClipboardView.SetText(DBDefinition.CustomConnectionString)
         Catch ex As Exception
            MessageView.Show("Exception in DBDefinitionView.OnCopyConnectionStringCommand:" & vbCrLf & ex.Message, ex)
         End Try
      End Sub

      Private _ShowTestDetailsCommand As CommandView
      Public Property ShowTestDetailsCommand As CommandView
         Get
            Return _ShowTestDetailsCommand
         End Get
         Set(value As CommandView)
            _ShowTestDetailsCommand = value
         End Set
      End Property

      Public Sub OnShowTestDetails(ByVal parameter As Object)
         Try
            MessageView.Show(ResultDetails)
         Catch ex As Exception
            MessageView.Show("Exception in DBDefinitionView.OnShowTestDetails:" & vbCrLf & ex.Message, ex)
         End Try
      End Sub

      Private Sub OnCanSetM4AppDBDefinitionChanged()
         ' The definition is compared to the application's current one by reference, so the button
         ' turns off only for that exact instance.
         SetM4AppDBDefinitionCommand.IsEnabled = DBDefinition.IsComplete AndAlso DBDefinition IsNot M4App.DBDefinition
      End Sub

      Private _SetM4AppDBDefinitionCommand As CommandView
      Public Property SetM4AppDBDefinitionCommand As CommandView
         Get
            Return _SetM4AppDBDefinitionCommand
         End Get
         Set(value As CommandView)
            _SetM4AppDBDefinitionCommand = value
         End Set
      End Property

      Public Sub OnSetM4AppDBDefinition(ByVal parameter As Object)
         Try
            ' The enabled state is recomputed straight after the switch, so the button turns off
            ' for the definition that was just made current.
            SharedView.BindingView.SetSelectedDBDefinition(DBDefinition)
            OnCanSetM4AppDBDefinitionChanged()
         Catch ex As Exception
            MessageView.Show("Exception in DBDefinitionView.OnSetM4AppDBDefinition:" & vbCrLf & ex.Message, ex)
         End Try
      End Sub

      Public ReadOnly Property CanShowPassword As Boolean
         Get
            Return M4App.AppSettings.CanShowPassword
         End Get
      End Property

      Public Property ShowPassword As Boolean
         Get
            ' Both the user preference and the application permission must be on. The setter
            ' stores the preference even when the permission is off, in which case this getter
            ' still returns False, and no change notification is raised.
            Return M4App.UserSettings.ShowPassword AndAlso M4App.AppSettings.CanShowPassword
         End Get
         Set(value As Boolean)
            M4App.UserSettings.ShowPassword = value
         End Set
      End Property

      Public ReadOnly Property CanAddCustomConnectionString As Boolean
         Get
            Return M4App.AppSettings.CanAddCustomConnectionString
         End Get
      End Property

   End Class

End Namespace
