' Presents the user's list of database definitions for binding and keeps it in step with
' M4App.UserDBDefinitions, wrapping each DBDefinition in a DBDefinitionView. The view collection
' is built from the model on first read. Add, remove and the current selection change the model
' list, the view collection and the selection together. The selection also turns the remove
' command on or off. A copy command puts the selected definition's XML on the clipboard, and a
' select command passes the selected definition to the shared binding view.
Imports GALNOTIA
Imports GALNOTIA.ApplicationModel
Imports GALNOTIA.Tools
Imports M4View.Common
Imports M4View.Messaging
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Namespace Main

Public Class UserDBDefinitionsView
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    '
    ' BindingView
    '-------------
    Public Shared ReadOnly Property BindingView As BindingView
        Get
            ' Created on first access and then shared by every instance of this class.
            If _BindingView Is Nothing Then
                _BindingView = New BindingView
            End If
            Return _BindingView
        End Get
    End Property
    Private Shared _BindingView As BindingView
    '
    ' DBDefinitionViews
    '-------------------
    Public ReadOnly Property DBDefinitionViews As ObservableCollection(Of DBDefinitionView)
        Get
            ' Built once from the model items on first read; after that, add and remove keep it in
            ' step by hand rather than rebuilding it.
            If _DBDefinitionViews Is Nothing Then
                _DBDefinitionViews = New ObservableCollection(Of DBDefinitionView)
                For Each DBDef As DBDefinition In M4App.UserDBDefinitions.Items
                    Dim DBDefView As DBDefinitionView = New DBDefinitionView(DBDef)
                    _DBDefinitionViews.Add(DBDefView)
                Next
            End If
            Return _DBDefinitionViews
        End Get
    End Property
    Private _DBDefinitionViews As ObservableCollection(Of DBDefinitionView)
    '
    ' SelectedDBDefinitionView
    '--------------------------
    Public Property SelectedDBDefinitionView As DBDefinitionView
        Get
            Return _SelectedDBDefinitionView
        End Get
        Set
            ' Only a real change goes on, so setting the same view again raises no events and
            ' leaves the command state as it is.
            If _SelectedDBDefinitionView IsNot Value Then
                _SelectedDBDefinitionView = Value

                If _SelectedDBDefinitionView Is Nothing Then
                    ' This is the only place the remove command's state changes, which ensures
                    ' RemoveDefinition never runs from the UI without a selection.
                    RemoveDefinitionCommand.IsEnabled = False
                Else
                    RemoveDefinitionCommand.IsEnabled = True
                End If

                RaisePropertyChanged("SelectedDBDefinitionView")
                ' DBDefinitionIsSelected is computed from this property, so it has to be announced
                ' here as well.
                RaisePropertyChanged("DBDefinitionIsSelected")
            End If
        End Set
    End Property
    Private _SelectedDBDefinitionView As DBDefinitionView
    '
    ' Property changed
    '------------------
    Protected Sub RaisePropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    '
    ' DBDefinitionIsSelected
    '------------------------
    Public ReadOnly Property DBDefinitionIsSelected As Boolean
        Get
            If SelectedDBDefinitionView Is Nothing Then
                Return False
            End If
            Return True
        End Get
    End Property
    '
    ' RemoveDefinitionCommand
    '-------------------------
    Public Property RemoveDefinitionCommand As New CommandView(AddressOf OnRemoveDefinition) With {.IsEnabled = False}
    Public Sub OnRemoveDefinition(parameter As Object)
        Try
            RemoveDefinition()
        Catch ex As Exception
            MessageView.Show("Exception in " & NameOf(UserDBDefinitionsView) & "." & NameOf(OnRemoveDefinition) & ":" & ControlChars.NewLine & ex.Message, ex)
        End Try
    End Sub
    Public Sub RemoveDefinition()
        ' Requires a selection, because SelectedDBDefinitionView is used before any null check.
        Dim Message As String = Resources.GetString("QustRemoveDatabaseFromList", "[Database]", SelectedDBDefinitionView.DBDefinition.Title)
        If MessageView.Show(Message, MessageButtons.YesNo) = MessageResult.Yes Then
            ' The view is released and removed while it is still the selection, because every step
            ' reads it through SelectedDBDefinitionView. Clearing the selection last also disables
            ' the remove command.
            M4App.UserDBDefinitions.Items.Remove(SelectedDBDefinitionView.DBDefinition)
            SelectedDBDefinitionView.Release()
            DBDefinitionViews.Remove(SelectedDBDefinitionView)
            SelectedDBDefinitionView = Nothing
        End If
    End Sub
    '
    ' SelectAppDBCommand
    '-------------------------
    Public Property SelectAppDBCommand As New CommandView(AddressOf OnSelectAppDB)
    Public Sub OnSelectAppDB(parameter As Object)
        Try
            ' Errors are reported as a warning about opening the application database, not as a
            ' generic exception message.
            SharedView.BindingView.SetSelectedDBDefinition(SelectedDBDefinitionView.DBDefinition)
        Catch ex As Exception
            MessageView.Show(Resources.GetString("ExprErrorOpeningApplicationDatabase", "[Error]", ex.Message), MessageSeverity.Warning)
        End Try
    End Sub
    '
    ' CopyDBDefinitionCommand
    '-------------------------
    Public Property CopyDBDefinitionCommand As New CommandView(AddressOf OnCopyDBDefinition)
    Public Sub OnCopyDBDefinition(parameter As Object)
        Try
            CopyDBDefinition()
        Catch ex As Exception
            MessageView.Show("Exception in " & NameOf(UserDBDefinitionsView) & "." & NameOf(OnCopyDBDefinition) & ":" & ControlChars.NewLine & ex.Message, ex)
        End Try
    End Sub
    Private Sub CopyDBDefinition()
        Dim Serializer As XMLSerializer(Of DBDefinition) = New XMLSerializer(Of DBDefinition)

        Dim Message As String
        ' TestResult is detached for the duration of serialisation so it is left out of the copied
        ' XML, then put back so the live definition is unchanged.
        Dim TestResult As TestResult = SelectedDBDefinitionView.DBDefinition.TestResult
        SelectedDBDefinitionView.DBDefinition.TestResult = Nothing
        Message = Serializer.GetXML(SelectedDBDefinitionView.DBDefinition)
        SelectedDBDefinitionView.DBDefinition.TestResult = TestResult
        ' Strips attributes of the form z:Id="iN" for N from 1 to 15. For example, z:Id="i3" is
        ' removed entirely.
        For i As Integer = 1 To 15
            Message = Message.Replace("z:Id=""i" & CStr(i) & """", "")
        Next
        ClipboardView.SetText(Message)
    End Sub
    '
    ' AddDBDefinitionCommand
    '-------------------------
    Public Property AddDBDefinitionCommand As New CommandView(AddressOf OnAddDBDefinition)
    Public Sub OnAddDBDefinition(parameter As Object)
        Try
            AddDBDefinition()
        Catch ex As Exception
            MessageView.Show("Exception in " & NameOf(UserDBDefinitionsView) & "." & NameOf(OnAddDBDefinition) & ":" & ControlChars.NewLine & ex.Message, ex)
        End Try
    End Sub
    Public Sub AddDBDefinition()
        Dim NewDBDef As DBDefinition = GetNewDefinition()
        ' The model gets the definition first. Setting the selection then enables the remove
        ' command before the new view joins the collection.
        M4App.UserDBDefinitions.Items.Add(NewDBDef)
        SelectedDBDefinitionView = New DBDefinitionView(NewDBDef)
        DBDefinitionViews.Add(SelectedDBDefinitionView)
    End Sub
    Private Function GetNewDefinition() As DBDefinition
        Dim TitleIndex As Integer = 1
        Dim BaseTitle As String = "Database "
        ' Picks the lowest free number starting at 1. If "Database 1" and "Database 2" exist, the
        ' result is "Database 3"; with an empty list it is "Database 1".
        Do While TitleExists(BaseTitle & TitleIndex.ToString(M4App.InvariantCulture))
            TitleIndex = TitleIndex + 1
        Loop

        Dim DBDefinition As DBDefinition = New DBDefinition With {
            .Title = BaseTitle & TitleIndex.ToString(M4App.InvariantCulture)
        }
        Return DBDefinition
    End Function
    Private Function TitleExists(title As String) As Boolean
        For Each DBDefinition As DBDefinition In M4App.UserDBDefinitions.Items
            If DBDefinition.Title = title Then
                Return True
            End If
        Next
        Return False
    End Function

End Class

End Namespace
