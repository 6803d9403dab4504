' Holds one field's value in an edit form and keeps three related values apart: the start value as
' loaded, the value the user entered, and the last value that passed validation. SetValue is the
' central path: blank input becomes Nothing, the DataField's rules validate it, and invalid input
' falls back to the last valid value. When an EmployField is attached, SetValue also checks write
' permission and selectability, takes or reports a row edit lock, and records validation and lock
' messages on the field; only then does it store the values and raise events. SetStartValue and
' OnReload route their values through SetValue, and OnReload reapplies an entry held back while a
' lock was being taken. FormatString supplies the display text by data type.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports GALNOTIA.ApplicationModel

Namespace EmployModel

  Public Class ValueObject
    Implements INotifyDataErrorInfo, INotifyPropertyChanged

#Region "INotifyPropertyChanged"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Every property notification in this class passes through here, so an override sees all of
    ''' them.
    ''' </summary>
    Protected Overridable Sub RaisePropertyChanged(ByVal propertyName As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub


#End Region

#Region "INotifyDataError"

    Public Event ErrorsChanged As EventHandler(Of DataErrorsChangedEventArgs) Implements INotifyDataErrorInfo.ErrorsChanged

    ''' <summary>
    ''' Backs INotifyDataErrorInfo only. It changes solely through AddValidationMessage and
    ''' RemoveExceptionMessage, which skip duplicates as judged by List.Contains.
    ''' </summary>
    Private errors As New List(Of ValidationResult)

    ''' <summary>
    ''' Every stored error belongs to the value as a whole, so the same list is returned for each of
    ''' the three value property names. Any other name gets Nothing.
    ''' </summary>
    Public Function GetErrors(ByVal propertyName As String) As System.Collections.IEnumerable Implements INotifyDataErrorInfo.GetErrors

      If propertyName = "Value" OrElse propertyName = "ValueString" OrElse
         propertyName = "ValueFormattedString" Then
        ' ToList hands out a new list, so a caller enumerating it is not affected by later Add or
        ' Remove calls.
        Return errors.ToList
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' Cached flag that only OnErrorsChanged refreshes, so it always matches the errors count after
    ''' each add or remove.
    ''' </summary>
    Private _HasErrors As Boolean
    Public ReadOnly Property HasErrors As Boolean Implements INotifyDataErrorInfo.HasErrors
      Get
        Return _HasErrors
      End Get
    End Property

    Public Sub AddValidationMessage(ByVal message As ValidationResult)
      If Not errors.Contains(message) Then
        errors.Add(message)
        ' Raised only when the list really changed; adding a message already present is silent.
        OnErrorsChanged()
      End If
    End Sub

    Public Sub RemoveExceptionMessage(ByVal message As ValidationResult)
      If errors.Contains(message) Then
        errors.Remove(message)
        OnErrorsChanged()
      End If
    End Sub

    ''' <summary>
    ''' HasErrors is updated before the events fire, so handlers that read it see the new state. One
    ''' event is raised for each name that shows this value.
    ''' </summary>
    Private Sub OnErrorsChanged()
      _HasErrors = errors.Count > 0
      RaiseEvent ErrorsChanged(Me, New DataErrorsChangedEventArgs("Value"))
      RaiseEvent ErrorsChanged(Me, New DataErrorsChangedEventArgs("ValueString"))
      RaiseEvent ErrorsChanged(Me, New DataErrorsChangedEventArgs("ValueFormattedString"))
      RaiseEvent ErrorsChanged(Me, New DataErrorsChangedEventArgs("ValidatedValueString"))
      RaiseEvent ErrorsChanged(Me, New DataErrorsChangedEventArgs("ValidatedValueFormattedString"))
    End Sub

#End Region

#Region "DataField und EmployField"

    ''' <summary>
    ''' Supplies the DataProperties whose Validate call decides in SetValue whether input is
    ''' accepted.
    ''' </summary>
    Private _DataField As DataField
    Public ReadOnly Property DataField As DataField
      Get
        Return Me._DataField
      End Get
    End Property

    ''' <summary>
    ''' Stays Nothing when built from a DataField alone. SetValue then throws on invalid input
    ''' instead of recording messages, and it skips permission and lock handling. Members that read
    ''' EmployField.AccessField directly, such as SetDefaultValue and the formatted-string
    ''' properties, need it set.
    ''' </summary>
    Private _EmployField As EmployField
    Public ReadOnly Property EmployField As EmployField
      Get
        Return Me._EmployField
      End Get
    End Property

    Public Sub New(dataField As ApplicationModel.DataField)
      ApplyDataField(dataField)
    End Sub

    ''' <summary>
    ''' The field and its Row must both exist; the data field is taken from the field's AccessField
    ''' so both constructors end with a DataField set.
    ''' </summary>
    Public Sub New(employField As EmployField)
      If employField Is Nothing Then
        Throw New ArgumentNullException("employField")
      ElseIf employField.Row Is Nothing Then
        Throw New ArgumentNullException("Row")
      Else
        ApplyDataField(employField.AccessField.DataField)
        Me._EmployField = employField
      End If
    End Sub

    ''' <summary>
    ''' An explicit DefaultValue wins for every field kind. Otherwise the exact runtime type of the
    ''' properties object picks a system default: server date plus offset, server time of day, or
    ''' the user's full name. The call goes through SetValue with the write-permission check.
    ''' </summary>
    Public Sub SetDefaultValue()
      If Me.EmployField.AccessField.AccessDataProperties Is Nothing Then Exit Sub

      If Me.EmployField.AccessField.AccessDataProperties.DefaultValue IsNot Nothing Then 'Zahlenfeld, Textfeld, Objektfeld
        SetValue(Me.EmployField.AccessField.AccessDataProperties.DefaultValue, Me)
      Else
        ' Select Case compares Type objects for equality, so subclasses of these property types
        ' match no case and get no default.
        Select Case Me.EmployField.AccessField.AccessDataProperties.GetType
          Case GetType(AccessDateProperties)
            Dim cadp As AccessDateProperties = DirectCast(Me.EmployField.AccessField.AccessDataProperties, AccessDateProperties)
            'Datum und Uhrzeit:
            If cadp.SystemDateIsDefaultValue Then
              ' The server clock is used rather than the local clock, then shifted by the
              ' configured DefaultDateOffset.
              SetValue(cadp.DefaultDateOffset.AddTimeSpan(M4App.DBAdapter.ServerTime), Me)
            End If

          Case GetType(AccessTimeSpanProperties) 'Uhrzeitfeld
            If DirectCast(Me.EmployField.AccessField.AccessDataProperties, AccessTimeSpanProperties).SystemTimeIsDefaultValue Then
              SetValue(M4App.DBAdapter.ServerTime.TimeOfDay, Me)
            End If

          Case GetType(AccessStringProperties) 'Textfeld
            Dim casp As AccessStringProperties = DirectCast(Me.EmployField.AccessField.AccessDataProperties, AccessStringProperties)

            If casp.LoginNameIsDefaultValue Then
              SetValue(M4App.UserFullName, Me)
            End If

        End Select

      End If

    End Sub

    Private Sub ApplyDataField(dataField As ApplicationModel.DataField)
      Me._DataField = dataField
    End Sub



#End Region

#Region "Start Value"

    ''' <summary>
    ''' Suggested date for a date picker. It is today when no field is attached or no start offset
    ''' is set, and the default Date value once a validated value exists. Otherwise it is the server
    ''' time shifted by StartDateOffset, cut to midnight for pure date fields.
    ''' </summary>
    Public ReadOnly Property StartDate() As Date
      Get
        If Me.EmployField Is Nothing Then
          Return Now.Date
        End If

        If Me.HasValidatedValue Then Return Nothing

        If TypeOf Me.EmployField.AccessField.AccessDataProperties Is AccessDateProperties Then
          Dim dp As AccessDateProperties = DirectCast(Me.EmployField.AccessField.AccessDataProperties, AccessDateProperties)

          If dp.StartDateOffset.IsEmpty Then
            Return Now.Date
          End If
          ' Server time here comes from the DataField's parent node adapter, not from
          ' M4App.DBAdapter as in SetDefaultValue.
          Dim sd As Date = Me.EmployField.AccessField.DataField.ParentNode.DBAdapter.ServerTime
          sd = dp.StartDateOffset.AddTimeSpan(sd)
          If Me.EmployField.AccessField.DataField.DataType = DataType.DateData Then
            sd = sd.Date
          End If
          Return sd
        Else
          Return Now.Date
        End If
      End Get
    End Property

    Public Event StartValueChanged(ByVal field As EmployField, ByVal sender As Object)

    Private _StartValue As Object
    Public Property StartValue As Object
      Get
        Return Me._StartValue
      End Get
      Set(value As Object)
        SetStartValue(value, Me)
      End Set
    End Property

    ''' <summary>
    ''' The start value is stored before SetValue runs, so SetValue compares the new value against
    ''' itself. A valid start value therefore yields IsEdited False and IsChanged False, takes no
    ''' lock, and clears any lock message. Write permission is not checked, so read-only fields can
    ''' still be loaded.
    ''' </summary>
    Public Sub SetStartValue(ByVal startValue As Object, ByVal sender As Object)
      'Leerstellen nicht akzeptieren:
      If startValue IsNot Nothing AndAlso startValue.ToString.Trim = "" Then
        startValue = Nothing
      End If
      Me._StartValue = startValue
      SetValue(startValue, sender, False)
      ' Forced False because an invalid start value is kept as the validated value without being
      ' marked edited.
      Me.IsEdited = False
      RaiseEvent StartValueChanged(EmployField, sender)

      ' Raised again without condition, because SetValue raises nothing when the new start equals
      ' the current value.
      RaisePropertyChanged("Value")
      RaisePropertyChanged("ValueString")
      RaisePropertyChanged("ValueFormattedString")
      RaisePropertyChanged("HasValue")
      RaisePropertyChanged("ValidatedValue")
      RaisePropertyChanged("ValidatedValueString")
      RaisePropertyChanged("ValidatedValueFormattedString")
      RaisePropertyChanged("HasValidatedValue")
      RaisePropertyChanged("ValueValidationResult")


      ' Sister fields are notified after this instance's own StartValueChanged listeners.
      FieldSistersDictionary.OnStartValueChanged(EmployField, sender)
    End Sub

    Public ReadOnly Property StartValueString As String
      Get
        If Me.StartValue Is Nothing Then
          Return ""
        Else
          Return Me.StartValue.ToString
        End If
      End Get
    End Property

    ''' <summary>
    ''' The selection items are searched by comparing string forms. A start value of 3 matches the
    ''' first item whose Value.ToString is "3", and that item's Header is returned. Without a match
    ''' the value is formatted by data type.
    ''' </summary>
    Public ReadOnly Property StartValueFormattedString() As String
      Get
        If Me.StartValue IsNot Nothing AndAlso EmployField.AccessField.SelectionList IsNot Nothing Then
          For Each si As SelectionItem In Me.EmployField.AccessField.SelectionItems
            If si.Value.ToString = Me.StartValueString Then
              Return si.Header
            End If
          Next
        End If

        Return FormatString(Me.StartValue, EmployField.AccessField)

      End Get
    End Property

    ''' <summary>
    ''' Only Nothing counts as empty here. SetStartValue already turns whitespace into Nothing, so
    ''' an empty string cannot arrive through it.
    ''' </summary>
    Public ReadOnly Property HasStartValue As Boolean
      Get
        If Me.StartValue Is Nothing Then Return False
        Return True
      End Get
    End Property

#End Region 'Start Value

#Region "IsChanged and IsEdited"

    Private _IsChanged As Boolean
    ''' <summary>
    ''' Compares the raw entered value with the start value, while IsEdited compares the validated
    ''' value. Example: start 5, user types invalid "abc" while 5 is the last valid value. IsChanged
    ''' becomes True, but the validated value stays 5, so IsEdited stays False.
    ''' </summary>
    Public Property IsChanged() As Boolean
      Get
        Return Me._IsChanged
      End Get
      Set(ByVal value As Boolean)
        If Me._IsChanged = value Then Exit Property
        Me._IsChanged = value
        RaisePropertyChanged("IsChanged")
      End Set
    End Property

    Private _IsEdited As Boolean
    Public Property IsEdited() As Boolean
      Get
        Return Me._IsEdited
      End Get
      Set(ByVal value As Boolean)

        If Me._IsEdited = value Then Exit Property
        Me._IsEdited = value
        RaisePropertyChanged("IsEdited")
      End Set
    End Property

#End Region

#Region "Value"


    ''' <summary>
    ''' Raised before validation, permission and selectability checks, so listeners can see a value
    ''' that is then rejected by an exception.
    ''' </summary>
    Public Event ValueChanging(ByVal field As EmployField, ByVal value As Object, ByVal sender As Object)
    Public Event ValueChanged(ByVal field As EmployField, ByVal sender As Object)

    Private _Value As Object
    Public Property Value As Object
      Get
        Return Me._Value
      End Get
      Set(value As Object)
        SetValue(value, Me)
      End Set
    End Property
    ''' <summary>
    ''' Holds an entry on an existing row that SetValue did not store because it first had to take
    ''' the self edit lock; OnReload reapplies it.
    ''' </summary>
    Private preReloadValue As Object

    Public Sub SetValue(ByVal value As Object, ByVal sender As Object)
      SetValue(value, sender, True)
    End Sub

    ''' <summary>
    ''' Nothing happens when the cleaned value does not differ from the current one, so entering
    ''' spaces into an empty field raises no events.
    ''' </summary>
    Public Sub SetValue(ByVal value As Object, ByVal sender As Object, ByVal checkWritePermission As Boolean)
      'Leerstellen nicht akzeptieren:
      If value IsNot Nothing AndAlso value.ToString.Trim = "" Then
        value = Nothing
      End If
      'Antwort wurde geändert:
      If Tools.ValueTypeFunctions.ValuesAreDifferent(value, Me._Value) Then
        'Aktuellen Wert aktualisieren :
        RaiseEvent ValueChanging(Me.EmployField, value, sender)

        'Neuen Validierungswert Ermitteln:
        Dim newValidatedValue As Object = value
        Dim newValidationResult As DataValidationResult
        Dim validatedValueHasChanged As Boolean
        Dim hadValidValue As Boolean
        newValidationResult = Me.DataField.DataProperties.Validate(newValidatedValue)
        ' Labels the validation message with the field header so the user can tell which field it
        ' belongs to.
        If Me.EmployField IsNot Nothing Then newValidationResult.Header = Me.EmployField.AccessField.Header
        'Antwort gültig:
        If newValidationResult.IsValid Then
          'Validierten Wert gerändert:
          validatedValueHasChanged = Tools.ValueTypeFunctions.ValuesAreDifferent(lastValidatedValue, newValidatedValue)
          ' Only valid input can change the validated value. For invalid input this flag stays
          ' False and no validated-value events fire.
          If validatedValueHasChanged Then
            'Geänderte Werte mitteilen:
            RaiseEvent ValidatedValueChanging(Me.EmployField, newValidatedValue, sender)
          End If
          '------------------------------------------------------------------------
          'Antwort ungültig:
        Else
          'Validierten Wert gerändert:
          If newValidatedValue IsNot Nothing AndAlso Tools.ValueTypeFunctions.ValuesAreDifferent(newValidatedValue, Me.StartValue) Then
            '...und nicht dem StartValue entspricht:
            newValidatedValue = lastValidatedValue
            ' Invalid input keeps the last valid value unless the input is Nothing or equals the
            ' start value. In those two cases the invalid value itself becomes the validated value
            ' and no valid-value hint is shown.
            hadValidValue = True
          End If
        End If

        If Me.EmployField IsNot Nothing Then
          'Schreibzugriffe blockieren:
          If checkWritePermission AndAlso Me.EmployField.WritePermission = False Then
            ' Thrown before any stored state changes, so a refused write leaves the value and
            ' messages as they were.
            Throw New Exceptions.StandardException(Tools.Resources.GetString("ExprNoWriteAccessToField", "[Field]", Me.EmployField.AccessField.Header))
          End If

          If value IsNot Nothing Then
            If Me.EmployField.SelectedItem IsNot Nothing AndAlso Not Me.EmployField.SelectedItem.Selectable Then
              ' An item that is no longer selectable may stay if it is already the start value,
              ' compared as strings, but cannot be newly chosen.
              If Me.StartValue Is Nothing OrElse value.ToString <> Me.StartValue.ToString Then
                Throw New Exceptions.StandardException(Tools.Resources.GetString("ExprValueNotSelectable", "[Value]", value.ToString))
              End If
            End If

          End If

          'Meldungen hinzufügen / entfernen:
          If newValidationResult.IsValid Then
            ' Valid input only removes the old message from the field; ValueValidationResult keeps
            ' returning the last invalid result until the next invalid input replaces it.
            If Me.ValueValidationResult IsNot Nothing Then
              Me.EmployField.RemoveResult(Me.ValueValidationResult)
            End If
          Else
            If Me.ValueValidationResult IsNot Nothing Then
              Me.EmployField.RemoveResult(Me.ValueValidationResult)
            End If
            Me._ValueValidationResult = newValidationResult

            Me.EmployField.AddResult(Me.ValueValidationResult)
          End If

          If hadValidValue Then
            ' The hint is added before its text is set. The text uses
            ' ValidatedValueFormattedString, which still reflects the stored validated value
            ' because the new one is assigned further down.
            Me.EmployField.AddResult(Me.ValidValueMessage)
            Me.ValidValueMessage.Message = Tools.Resources.GetString("ExprCurrentValidValueIs", "[Value]", Me.ValidatedValueFormattedString)
          Else
            Me.EmployField.RemoveResult(Me.ValidValueMessage)
          End If

        Else
          If Not newValidationResult.IsValid Then
            ' Without an attached field there is nowhere to show a message, so invalid input is
            ' refused by an exception.
            Throw New Exceptions.StandardException(newValidationResult.Message)
          End If
        End If
        '---------------------------------------------------

        'Neuen Wert prüfen / löschen:
        Dim valueIsEditedValue As Boolean = Tools.ValueTypeFunctions.ValuesAreDifferent(newValidatedValue, Me.StartValue)

        ' A lock is needed only when the validated value moves away from the start value and the
        ' row is not already locked by this user.
        If valueIsEditedValue Then
          If Me.EmployField IsNot Nothing Then
            If Me.EmployField.Row.EditLockType <> LockType.Self Then
              ' The lock is requested for the root row, so one lock covers all fields of the
              ' record.
              Dim lockData As DataAdapter.LockData = M4App.EditLockAdapter.GetOrSetLock(Me.EmployField.Row.AccessRootRow.M4ID)
              If lockData.IsSelfLock Then
                If Not Me.EmployField.Row.IsNew Then preReloadValue = value
                Me.EmployField.Row.SetSelfEditLock(Me)
                If Not Me.EmployField.Row.IsNew Then
                  ' On an existing row the entry is not stored yet; it waits in preReloadValue
                  ' until OnReload. New rows continue and store it at once.
                  Exit Sub
                End If
              Else
                ' Someone else's lock does not block the entry; the row is marked foreign-locked
                ' and a no-saving message is attached.
                Me.EmployField.Row.EditLockType = LockType.Foreign
                Me.EmployField.Row.ForeignEditLock = lockData
                SetLockValidationResult(lockData)
              End If
            End If
          End If

        Else
          ' Returning to the start value drops any lock message this field raised.
          RemoveLockValidationResult()

        End If

        'Daten übergeben:
        Me._Value = value
        Me._ValidatedValue = newValidatedValue

        'Edited-Value zuweisen:
        Me.IsEdited = valueIsEditedValue

        'IsChanged Updaten:
        Me.IsChanged = Tools.ValueTypeFunctions.ValuesAreDifferent(value, Me.StartValue)

        'Neuen Validierungswert Mitteilen?:
        If validatedValueHasChanged Then
          ' Sister fields are told before lastValidatedValue is updated and before this instance's
          ' ValidatedValueChanged event.
          FieldSistersDictionary.OnValidatedValueChanged(EmployField, sender)
          lastValidatedValue = newValidatedValue
          RaiseEvent ValidatedValueChanged(Me.EmployField, sender)
        End If

        RaiseEvent ValueChanged(Me.EmployField, sender)

        'Meldungen:
        RaisePropertyChanged("Value")
        RaisePropertyChanged("ValueString")
        RaisePropertyChanged("ValueFormattedString")
        RaisePropertyChanged("HasValue")
        RaisePropertyChanged("ValidatedValue")
        RaisePropertyChanged("ValidatedValueString")
        RaisePropertyChanged("ValidatedValueFormattedString")
        RaisePropertyChanged("HasValidatedValue")
        RaisePropertyChanged("ValueValidationResult")

      End If

    End Sub

    Private _ValueValidationResult As DataValidationResult
    Public ReadOnly Property ValueValidationResult As DataValidationResult
      Get
        Return _ValueValidationResult
      End Get

    End Property

    Private lockResult As LockValidationResult
    ''' <summary>
    ''' Replaces any earlier lock message, so at most one lock message from this value is on the
    ''' field.
    ''' </summary>
    Private Sub SetLockValidationResult(ByVal lockData As DataAdapter.LockData)
      Dim messages As New Dictionary(Of String, String)
      If lockResult IsNot Nothing Then
        EmployField.RemoveResult(lockResult)
      End If
      lockResult = New LockValidationResult

      ' These placeholders are filled into the ExprRecordLockedByAt resource text.
      messages.Add("[Record]", EmployField.Row.AccessRootRow.Header)
      messages.Add("[User]", lockData.UserName)
      messages.Add("[Date]", lockData.StartDate.Value.ToShortDateString)
      messages.Add("[Time]", lockData.StartDate.Value.ToShortTimeString)

      lockResult.Header = Tools.Resources.GetString("NounObjectLocked", "[Object]", EmployField.AccessField.Header)
      lockResult.Message = Tools.Resources.GetString("ExprRecordLockedByAt", messages)
      ' NoSaving marks this message as one that prevents the record from being saved.
      lockResult.NoSaving = True
      EmployField.AddResult(lockResult)
    End Sub

    Private Sub RemoveLockValidationResult()
      If Me.EmployField IsNot Nothing AndAlso lockResult IsNot Nothing Then
        Me.EmployField.RemoveResult(lockResult)
      End If
      lockResult = Nothing
    End Sub

    Public ReadOnly Property ValueString As String
      Get
        If Me.Value Is Nothing Then
          Return ""
        Else
          Return Me.Value.ToString
        End If
      End Get
    End Property

    ''' <summary>
    ''' Priority is the field's selected item header, then the selection entry keyed by the raw
    ''' Value, then formatting by data type.
    ''' </summary>
    Public ReadOnly Property ValueFormattedString() As String
      Get
        If Me.EmployField.SelectedItem IsNot Nothing Then
          Return Me.EmployField.SelectedItem.Header
        ElseIf Me.Value IsNot Nothing AndAlso EmployField.AccessField.SelectionList IsNot Nothing Then
          If EmployField.AccessField.SelectionItemDictionary.ContainsKey(Me.Value) Then
            Return EmployField.AccessField.SelectionItemDictionary(Me.Value).Header
          End If
        End If

        Return FormatString(Me.Value, EmployField.AccessField)

      End Get
    End Property

    ''' <summary>
    ''' Both Nothing and a value whose string form is empty count as no value.
    ''' </summary>
    Public ReadOnly Property HasValue As Boolean
      Get
        If Me.Value Is Nothing OrElse Me.Value.ToString = "" Then Return False
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Goes through the Value setter, so write permission is checked and events fire as for user
    ''' input.
    ''' </summary>
    Public Sub ResetValue()
      Me.Value = Me.StartValue
    End Sub

    ''' <summary>
    ''' A changed reload value becomes the new start and current value, and a reload triggered by
    ''' this instance releases the record lock. Example: start 5, user enters 7 on an existing row.
    ''' SetValue takes the lock, stores 7 in preReloadValue and exits. A later OnReload of 5 from
    ''' this instance then sets Value to 7, which is stored now that the row is self-locked.
    ''' </summary>
    Public Sub OnReload(reloadValue As Object, sender As Object)

      If Tools.ValueTypeFunctions.ValuesAreDifferent(reloadValue, Me.StartValue) Then 'Wert aktualisiert:
        Me.StartValue = reloadValue

        Me.Value = Me.StartValue
        If sender Is Me Then Me.EmployField.Row.AccessRootRow.RemoveEditLock()
      Else
        If sender Is Me AndAlso Tools.ValueTypeFunctions.ValuesAreDifferent(preReloadValue, Me.Value) Then
          Me.Value = preReloadValue
        End If
      End If

    End Sub

#End Region 'Value

#Region "ValidatedValue"

    Public Event ValidatedValueChanging(ByVal field As EmployField, ByVal value As Object, ByVal sender As Object)
    Public Event ValidatedValueChanged(ByVal field As EmployField, ByVal sender As Object)

    Private _ValidatedValue As Object
    ''' <summary>
    ''' Last value announced as valid. _ValidatedValue can differ from it when an invalid start
    ''' value or Nothing was accepted as the validated value.
    ''' </summary>
    Private lastValidatedValue As Object
    Public ReadOnly Property ValidatedValue() As Object
      Get
        Return Me._ValidatedValue
      End Get
    End Property

    Public ReadOnly Property ValidatedValueString() As String
      Get
        If Me.ValidatedValue Is Nothing Then
          Return ""
        Else
          Return Me.ValidatedValue.ToString
        End If
      End Get
    End Property

    Public ReadOnly Property ValidatedValueFormattedString() As String
      Get
        If Me.EmployField.SelectedItem IsNot Nothing Then
          Return Me.EmployField.SelectedItem.Header
        ElseIf Me.ValidatedValue IsNot Nothing AndAlso EmployField.AccessField.SelectionList IsNot Nothing Then
          If EmployField.AccessField.SelectionItemDictionary.ContainsKey(Me.ValidatedValue) Then
            Return EmployField.AccessField.SelectionItemDictionary(Me.ValidatedValue).Header
          End If
        End If

        Return FormatString(Me.ValidatedValue, EmployField.AccessField)

      End Get
    End Property

    Public ReadOnly Property HasValidatedValue As Boolean
      Get
        If Me.ValidatedValue Is Nothing OrElse Me.ValidatedValue.ToString = "" Then Return False
        Return True
      End Get
    End Property

#End Region 'ValidatedValue

#Region "ValidatedValue vs. EditedValue"

    ''' <summary>
    ''' True when the entry was kept as the validated value rather than replaced by the last valid
    ''' value.
    ''' </summary>
    Public ReadOnly Property ValidatedValueIsEditedValue() As Boolean
      Get
        Return Not Tools.ValueTypeFunctions.ValuesAreDifferent(Me.ValidatedValue, Me.Value)
      End Get
    End Property


    ''' <summary>
    ''' Created on first use and reused, so AddResult and RemoveResult in SetValue always refer to
    ''' the same message object.
    ''' </summary>
    Private _ValidValueMessage As ValidationResult
    Public ReadOnly Property ValidValueMessage() As ValidationResult
      Get
        If _ValidValueMessage Is Nothing Then
          _ValidValueMessage = New ValidationResult
        End If
        Return _ValidValueMessage
      End Get
    End Property

#End Region 'ValidatedValue vs. EditedValue

#Region "FormatString"

    ''' <summary>
    ''' The placeholder for empty values comes from the CharNullValue resource.
    ''' </summary>
    Public Shared Function FormatString(ByVal value As Object, ByVal accessField As GALNOTIA.ApplicationModel.AccessField) As String
      Return FormatString(value, accessField, Tools.Resources.GetString("CharNullValue"))
    End Function

    ''' <summary>
    ''' DBNull and Nothing both give nullString. Booleans show "x" for true and an empty string for
    ''' false, and dates use the current culture's short formats. Image paths keep only the text
    ''' before the first "|", so "a.jpg|b" shows "a.jpg". Every other type falls back to ToString.
    ''' </summary>
    Public Shared Function FormatString(ByVal value As Object, ByVal accessField As GALNOTIA.ApplicationModel.AccessField, ByVal nullString As String) As String

      If accessField Is Nothing Then
        Throw New ArgumentNullException("accessField")
      End If

      'wenn leer:
      If value Is Nothing OrElse value Is DBNull.Value Then
        Return nullString
      End If

      'ja / nein Felder
      Select Case accessField.DataField.DataType
        Case DataType.BooleanData
          If CBool(value) Then
            Return "x"
          Else
            Return ""
          End If
        Case DataType.DateData
          Dim v As Date = CDate(value)
          Return v.ToShortDateString
        Case DataType.DateTimeData
          Dim v As Date = CDate(value)
          Return v.ToShortDateString & " " & v.ToShortTimeString
        Case DataType.ImagePathData
          Return value.ToString.Split("|")(0)
      End Select

      Return value.ToString
    End Function

#End Region



  End Class

End Namespace
