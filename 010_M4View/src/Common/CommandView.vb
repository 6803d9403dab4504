' Wraps a delegate supplied at construction as a bindable command, with display properties such as
' header, tooltip, icon and the default and cancel flags, each of which raises PropertyChanged
' when set. CanExecute is True only while the command is both visible and enabled. The IsEnabled
' and IsVisible setters raise CanExecuteChanged so that command sources query it again. Execute
' falls back to the stored Parameter when the caller passes Nothing.
Imports System.ComponentModel
Imports System.Windows.Input
Namespace Common
  Public Class CommandView : Implements ICommand, INotifyPropertyChanged

    ''' <summary>
    ''' Shared by all instances. Changing it does not notify existing instances, so their
    ''' IconOpacity bindings keep the old value until IsEnabled is set again.
    ''' </summary>
    Public Shared DisabledIconOpacity As Double = 0.3

#Region "INotifyPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(propertyName As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region


#Region "New"
    Public Sub New(ByVal commandDelegate As ICommandFunction)
      ' The delegate is stored as given and called by every Execute.
      _Execute = commandDelegate
    End Sub
#End Region

#Region "Properties"

    Public Property Header As String
      Set(value As String)
        _Header = value
        RaisePropertyChanged("Header")
      End Set
      Get
        Return (_Header)
      End Get
    End Property


    Public Property ToolTipText As String
      Set(value As String)
        _ToolTipText = value
        RaisePropertyChanged("ToolTipText")
      End Set
      Get
        Return (_ToolTipText)
      End Get
    End Property

    Public Property Icon As String
      Set(value As String)
        _Icon = value
        RaisePropertyChanged("Icon")
      End Set
      Get
        Return (_Icon)
      End Get
    End Property

    Public Property Parameter As Object
      Set(value As Object)
        _Parameter = value
        RaisePropertyChanged("Parameter")
      End Set
      Get
        Return (_Parameter)
      End Get
    End Property

    Public Property IsEnabled As Boolean
      Set(value As Boolean)
        _IsEnabled = value
        RaisePropertyChanged("IsEnabled")
        ' IconOpacity is derived from IsEnabled, so it gets its own notification here.
        ' CanExecuteChanged is raised as well so that controls re-enable or disable themselves.
        RaisePropertyChanged("IconOpacity")
        RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
      End Set
      Get
        Return (_IsEnabled)
      End Get
    End Property

    Public ReadOnly Property IconOpacity As Double
      Get
        ' With the default DisabledIconOpacity, a disabled command reports 0.3 and an enabled one
        ' reports 1.
        If IsEnabled Then
          Return (1)
        Else
          Return (DisabledIconOpacity)
        End If
      End Get
    End Property

    Public Property IsCancel As Boolean
      Set(value As Boolean)
        _IsCancel = value
        RaisePropertyChanged("IsCancel")
      End Set
      Get
        Return (_IsCancel)
      End Get
    End Property

    Public Property IsDefault As Boolean
      Set(value As Boolean)
        _IsDefault = value
        RaisePropertyChanged("IsDefault")
      End Set
      Get
        Return (_IsDefault)
      End Get
    End Property

    Public Property IsVisible As Boolean
      Set(value As Boolean)
        _IsVisible = value
        RaisePropertyChanged("IsVisible")
        ' Visibility also feeds CanExecute, so a hidden command cannot execute even while
        ' IsEnabled is True.
        RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
      End Set
      Get
        Return (_IsVisible)
      End Get
    End Property

    Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
      Return _IsVisible AndAlso _IsEnabled
    End Function

    Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
    Public Sub Execute(parameter As Object) Implements ICommand.Execute
      ' A command source that passes no parameter gets the stored Parameter. Execute does not
      ' check CanExecute itself.
      If parameter Is Nothing Then parameter = Me.Parameter
      _Execute(parameter)
    End Sub

#End Region

#Region "Private Property"
    Private _Header As String
    Private _ToolTipText As String
    Private _Icon As String
    Private _Parameter As Object
    ''' <summary>
    ''' Both flags default to True, so a new command can execute immediately.
    ''' </summary>
    Private _IsEnabled As Boolean = True
    Private _IsCancel As Boolean
    Private _IsDefault As Boolean
    Private _IsVisible As Boolean = True
    Private _Execute As ICommandFunction
#End Region
  End Class
End Namespace
