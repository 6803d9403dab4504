' Asks the user to accept the usage terms before starting. Four read-only flags choose which terms
' text to show from the app type and the language key. The IAgree value is written straight into
' the user settings, and the start handler applies that acceptance and then moves on to the start
' screen. The control is its own DataContext, so the XAML binds to these members.
Imports System.ComponentModel
Imports System.Windows
Imports GALNOTIA
Imports GALNOTIA.ApplicationModel
Imports M4LibWpf.Components
Imports M4View.Common
Imports M4View.Messaging
Imports M4View.Main

Namespace MainControls
Public Class AcceptUsageControl
    Inherits ComponentControl

#Region "Fields"
    Private _IAgree As Boolean
#End Region

#Region "Public Properties"
    Public ReadOnly Property ShowGermanAcceptUsageBackOffice() As Boolean
        Get
            If M4App.AppSettings.M4AppType = M4AppType.BackOffice AndAlso M4App.UserSettings.LanguageKey = "DE" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' True for a BackOffice app whose language is not DE. For BackOffice exactly one of the two
    ''' BackOffice flags is true, and for other app types both are false. For example, BackOffice
    ''' with EN gives German False and English True.
    ''' </summary>
    Public ReadOnly Property ShowEnglishAcceptUsageBackOffice() As Boolean
        Get
            Return M4App.AppSettings.M4AppType = M4AppType.BackOffice AndAlso ShowGermanAcceptUsageBackOffice = False
        End Get
    End Property

    Public ReadOnly Property ShowGermanAcceptUsageCreator() As Boolean
        Get
            If M4App.AppSettings.M4AppType = M4AppType.Creator AndAlso M4App.UserSettings.LanguageKey = "DE" Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property ShowEnglishAcceptUsageCreator() As Boolean
        Get
            Return M4App.AppSettings.M4AppType = M4AppType.Creator AndAlso ShowGermanAcceptUsageCreator = False
        End Get
    End Property

    Public Property IAgree() As Boolean
        Get
            Return _IAgree
        End Get
        Set(ByVal value As Boolean)
            ' Each assignment also updates UsageAccepted at once. The field starts False and is
            ' not loaded from the settings.
            _IAgree = value
            M4App.UserSettings.UsageAccepted = IAgree
            RaisePropertyChanged("IAgree")
        End Set
    End Property
#End Region

#Region "Create and Destroy"
    Public Sub New()
        InitializeComponent()
        Me.DataContext = Me
    End Sub
#End Region

#Region "Event Handlers"
    Private Sub OnStart(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            ' ApplyUsageAccepted runs first. If it throws, the screen does not change and the
            ' error is shown instead.
            SharedView.BindingView.ApplyUsageAccepted()
            SharedView.MainControlsView.ShowMainControl(MainControlType.StartControl)
        Catch ex As System.Exception
            MessageView.Show("Exception in AcceptUsageControl.OnStart: " & vbCrLf & ex.Message, ex)
        End Try
    End Sub

#End Region

End Class
End Namespace
