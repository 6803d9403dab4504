Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Windows
Imports Xceed.Wpf.Toolkit

Namespace ApplicationModel

''' <summary>
''' Four-part version number. The parts are serialized and the string is derived from them. Changing
''' any part raises only "VersionString", never the part's own name, so bindings to Major and the
''' other parts are not refreshed by these events.
''' </summary>
<DataContract()>
Public Class AppModelVersion
    Implements System.ComponentModel.INotifyPropertyChanged
   ''' <summary>
   ''' Handlers receive this instance as sender, and each raise creates a new event-args object
   ''' carrying the changed name.
   ''' </summary>
   Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

   ''' <summary>
   ''' Protected so derived types can announce other names; in Visual Basic, RaiseEvent with no
   ''' handlers attached does nothing.
   ''' </summary>
   Protected Sub RaisePropertyChanged(ByVal propertyName As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
   End Sub

    Private _Major As Integer
    ''' <summary>
    ''' DataContractSerializer fills DataMember properties through their setters, so deserializing
    ''' nonzero parts raises the same notification.
    ''' </summary>
    <DataMember()>
    <Category("AppModelVersion")>
    <Description("Major Version. First version number in version info.")>
   <PropertyGrid.Attributes.PropertyOrder(0)>
    Public Property Major As Integer
        Get
            Return _Major
        End Get
        Set(value As Integer)
            ' Assigning the value already held raises no event, so repeated writes of one value
            ' stay silent.
            If _Major = value Then Return
            _Major = value
            ' VersionString has no backing field and is rebuilt on every read, so this
            ' notification is what prompts bindings to read it again.
            RaisePropertyChanged("VersionString")
        End Set
    End Property

    Private _Minor As Integer
    <DataMember()>
    <PropertyGrid.Attributes.PropertyOrder(1)>
    <Category("AppModelVersion")>
    <Description("Minor Version. Second version number in version info.")>
    Public Property Minor As Integer
        Get
            Return _Minor
        End Get
        Set(value As Integer)
            If _Minor = value Then Return
            _Minor = value
            RaisePropertyChanged("VersionString")
        End Set
    End Property

    Private _Built As Integer
    <DataMember()>
    <PropertyGrid.Attributes.PropertyOrder(2)>
    <Category("AppModelVersion")>
    <Description("Built Version. Third version number in version info.")>
    Public Property Built As Integer
        Get
            Return _Built
        End Get
        Set(value As Integer)
            If _Built = value Then Return
            _Built = value
            RaisePropertyChanged("VersionString")
        End Set
    End Property

    Private _Revision As Integer
    <DataMember()>
    <PropertyGrid.Attributes.PropertyOrder(3)>
    <Category("AppModelVersion")>
    <Description("Revision Version. Fourth version number in version info.")>
    Public Property Revision As Integer
        Get
            Return _Revision
        End Get
        Set(value As Integer)
            If _Revision = value Then Return
            _Revision = value
            RaisePropertyChanged("VersionString")
        End Set
    End Property

    ''' <summary>
    ''' Kept out of serialization and hidden from the property grid, because it is always rebuilt
    ''' from the four stored parts.
    ''' </summary>
    <IgnoreDataMember()>
    <Browsable(False)>
    Public ReadOnly Property VersionString As String
        Get
            Return _Major.ToString(M4App.InvariantCulture) & "." & _Minor.ToString(M4App.InvariantCulture) & "." & Built.ToString(M4App.InvariantCulture) & "." & _Revision.ToString(M4App.InvariantCulture)
        End Get
    End Property

    ''' <summary>
    ''' Makes the object display as its version string wherever it is turned into text.
    ''' </summary>
    Public Overrides Function toString() As String
        ' Visual Basic names are case-insensitive, so this lowercase declaration still overrides
        ' Object.ToString.
        Return VersionString
    End Function
End Class

End Namespace
