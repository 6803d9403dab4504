' Tracks which main screen is shown and mirrors it as eight bindable checked flags for menu items.
' ShowMainControl raises MainControlRequest so that listeners can switch the content, and then
' updates the flags. SetCheckedMenuItem clears all eight flags before setting at most one, so no
' more than one is ever True afterwards. StartControl leaves every flag cleared, and an unexpected
' value is reported through MessageView instead of throwing.
Imports System.ComponentModel
Imports GALNOTIA.Exceptions

Namespace Main
  Public Class MainControlsView : Implements INotifyPropertyChanged

#Region "INotifyPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub RaisePropertyChanged(propertyName As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

#Region "Event definitions"
    ''' <summary>
    ''' Raised before the flags change, so handlers still see the previous checked state.
    ''' </summary>
    Public Event MainControlRequest(ByVal mainControlType As MainControlType)
#End Region

#Region "Public access"

    ''' <summary>
    ''' The request is raised first and the menu state second; a handler that throws stops the flags
    ''' from updating.
    ''' </summary>
    Public Sub ShowMainControl(ByVal mainControlType As MainControlType)
      RaiseEvent MainControlRequest(mainControlType)
      SetCheckedMenuItem(mainControlType)
    End Sub

    ''' <summary>
    ''' Every reset raises its own PropertyChanged, so re-showing the current screen briefly reports
    ''' False and then True. For example, ShowMainControl(AboutControl) while Options is checked
    ''' sends eight False notifications and then About True.
    ''' </summary>
    Public Sub SetCheckedMenuItem(ByVal mainControlType As MainControlType)
      UserDBDefinitionsControlIsChecked = False
      DBDefinitionSelectorControlIsChecked = False
      AppDBCreatorControlIsChecked = False
      AppModelControlIsChecked = False
      ClientControlIsChecked = False
      AboutControlIsChecked = False
      OptionsControlIsChecked = False
      LicenseControlIsChecked = False
      Select Case (mainControlType)
        Case MainControlType.UserDBDefinitionsControl
          UserDBDefinitionsControlIsChecked = True
        Case MainControlType.DBDefinitionSelectorControl
          DBDefinitionSelectorControlIsChecked = True
        Case MainControlType.AppDBCreatorControl
          AppDBCreatorControlIsChecked = True
        Case MainControlType.AppModelControl
          AppModelControlIsChecked = True
        Case MainControlType.LicenseControl
          LicenseControlIsChecked = True
        Case MainControlType.ClientControl
          ClientControlIsChecked = True
        Case MainControlType.AboutControl
          AboutControlIsChecked = True
        Case MainControlType.OptionsControl
          OptionsControlIsChecked = True
        ' StartControl has no menu item; this empty case keeps it out of Case Else, so all flags
        ' stay cleared and no error is shown.
        Case MainControlType.StartControl
        Case Else
          ' The error is shown to the user instead of thrown, and every flag stays False.
          Messaging.MessageView.Show(New StandardException("Unexpected MainControlType: " & mainControlType.ToString))
      End Select
    End Sub

#End Region

#Region "Checked property"

    ''' <summary>
    ''' Like every checked flag below, the setter raises PropertyChanged even when the value does
    ''' not change.
    ''' </summary>
    Public Property UserDBDefinitionsControlIsChecked As Boolean
      Get
        Return (_UserDBDefinitionsControlIsChecked)
      End Get
      Set(value As Boolean)
        _UserDBDefinitionsControlIsChecked = value
        RaisePropertyChanged("UserDBDefinitionsControlIsChecked")
      End Set
    End Property
    Private _UserDBDefinitionsControlIsChecked As Boolean

    Public Property DBDefinitionSelectorControlIsChecked As Boolean
      Get
        Return (_DBDefinitionSelectorControlIsChecked)
      End Get
      Set(value As Boolean)
        _DBDefinitionSelectorControlIsChecked = value
        RaisePropertyChanged("DBDefinitionSelectorControlIsChecked")
      End Set
    End Property
    Private _DBDefinitionSelectorControlIsChecked As Boolean

    Public Property AppDBCreatorControlIsChecked As Boolean
      Get
        Return (_AppDBCreatorControlIsChecked)
      End Get
      Set(value As Boolean)
        _AppDBCreatorControlIsChecked = value
        RaisePropertyChanged("AppDBCreatorControlIsChecked")
      End Set
    End Property
    Private _AppDBCreatorControlIsChecked As Boolean


    Public Property AppModelControlIsChecked As Boolean
      Get
        Return (_AppModelControlIsChecked)
      End Get
      Set(value As Boolean)
        _AppModelControlIsChecked = value
        RaisePropertyChanged("AppModelControlIsChecked")
      End Set
    End Property
    Private _AppModelControlIsChecked As Boolean

    Public Property LicenseControlIsChecked As Boolean
      Get
        Return (_LicenseControlIsChecked)
      End Get
      Set(value As Boolean)
        _LicenseControlIsChecked = value
        RaisePropertyChanged("LicenseControlIsChecked")
      End Set
    End Property
    Private _LicenseControlIsChecked As Boolean


    Public Property ClientControlIsChecked As Boolean
      Get
        Return (_ClientControlIsChecked)
      End Get
      Set(value As Boolean)
        _ClientControlIsChecked = value
        RaisePropertyChanged("ClientControlIsChecked")
      End Set
    End Property
    Private _ClientControlIsChecked As Boolean


    Public Property AboutControlIsChecked As Boolean
      Get
        Return (_AboutControlIsChecked)
      End Get
      Set(value As Boolean)
        _AboutControlIsChecked = value
        RaisePropertyChanged("AboutControlIsChecked")
      End Set
    End Property
    Private _AboutControlIsChecked As Boolean


    Public Property OptionsControlIsChecked As Boolean
      Get
        Return (_OptionsControlIsChecked)
      End Get
      Set(value As Boolean)
        _OptionsControlIsChecked = value
        RaisePropertyChanged("OptionsControlIsChecked")
      End Set
    End Property
    Private _OptionsControlIsChecked As Boolean

#End Region

  End Class
End Namespace
