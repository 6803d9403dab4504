' Describes one menu entry for serialization and property-grid editing, and raises PropertyChanged
' from its setters so bound views can update. The icon lives in one FileData field that is reached
' in three ways. IconSourceData serializes the icon only when it is non-empty, IconSource creates
' it on demand for editing, and changes inside the icon are relayed as IconSource and
' HasIconSource notifications. IsEnabled and IsVisible are not serialized and start as True, also
' after deserialization. RaiseCommand lets a view fire the Command event with a parameter.
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes

Namespace ApplicationModel
<DataContract()>
Public Class MenuItemData
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    <DataMember(EmitDefaultValue:=False),
     Browsable(True),
     Category("MenuItemData"),
     Description("Title of MenuItem.")>
    Public Property Title As String
        Get
            Return _Title
        End Get
        Set
            _Title = Value
            RaisePropertyChanged("Title")
        End Set
    End Property
    Private _Title As String

    Private WithEvents _IconSource As FileData
    ''' <summary>
    ''' Because _IconSource is declared WithEvents, this handler follows whichever FileData is
    ''' currently stored in it, including one assigned by the deserializer or created by IconSource.
    ''' </summary>
    Private Sub OnIconSourcePropertyChanged(sender As Object, e As PropertyChangedEventArgs) Handles _IconSource.PropertyChanged
        RaisePropertyChanged("IconSource")
        RaisePropertyChanged("HasIconSource")
    End Sub
    <DataMember(EmitDefaultValue:=False),
     Browsable(False)>
    Private Property IconSourceData As FileData
        Get
            ' Returning Nothing for an empty icon, together with EmitDefaultValue False, leaves
            ' empty icons out of the serialized data.
            If _IconSource Is Nothing OrElse _IconSource.IsEmpty Then
                Return Nothing
            End If
            Return _IconSource
        End Get
        Set
            _IconSource = Value
            RaisePropertyChanged("IconSource")
            RaisePropertyChanged("HasIconSource")
        End Set
    End Property
    <IgnoreDataMember,
     Browsable(True),
     Category("MenuItemData"),
     Description("FileData of icon for MenuItem."),
     ExpandableObject>
    Public ReadOnly Property IconSource As FileData
        Get
            ' Creating the FileData on demand gives the property grid an object to expand. It also
            ' lets HasIconSource test IsEmpty without a null check, although reading HasIconSource
            ' therefore creates the instance.
            If _IconSource Is Nothing Then
                _IconSource = New FileData
            End If
            Return _IconSource
        End Get
    End Property
    <IgnoreDataMember,
     Browsable(True),
     Category("MenuItemData"),
     Description("Indicates if IconSource is defined.")>
    Public ReadOnly Property HasIconSource As Boolean
        Get
            Return Not IconSource.IsEmpty
        End Get
    End Property

    <IgnoreDataMember,
     Browsable(True),
     Category("MenuItemData"),
     Description("Used to define if MenuItem is enabled for selection.")>
    Public Property IsEnabled As Boolean
        Get
            Return _IsEnabled
        End Get
        Set
            ' Only a real change raises the notification, unlike the other setters, which notify
            ' on every assignment.
            If _IsEnabled <> Value Then
                _IsEnabled = Value
                RaisePropertyChanged("IsEnabled")
            End If
        End Set
    End Property
    Private _IsEnabled As Boolean = True
    <IgnoreDataMember,
     Browsable(True),
     Category("MenuItemData"),
     Description("Used to define if MenuItem is visible.")>
    Public Property IsVisible As Boolean
        Get
            Return _IsVisible
        End Get
        Set
            _IsVisible = Value
            RaisePropertyChanged("IsVisible")
        End Set
    End Property
    Private _IsVisible As Boolean = True
    ''' <summary>
    ''' The data contract deserializer runs neither constructors nor field initializers, so without
    ''' this step both non-serialized flags would come back False and the item would be hidden and
    ''' disabled.
    ''' </summary>
    <OnDeserializing()>
    Private Sub OnDeserializingSetDefaults(context As StreamingContext)
        _IsEnabled = True
        _IsVisible = True
    End Sub

    <DataMember(EmitDefaultValue:=False),
     Browsable(True),
     Category("MenuItemData"),
     Description("Used to define if MenuItem is to be preceded by separator. Separator will only be added if this item is not the first item.")>
    Public Property AddSeparator As Boolean
        Get
            Return _AddSeparator
        End Get
        Set
            _AddSeparator = Value
            RaisePropertyChanged("AddSeparator")
        End Set
    End Property
    Private _AddSeparator As Boolean

    <DataMember(EmitDefaultValue:=False),
     Browsable(True),
     Category("MenuItemData"),
     Description("Used to define if MenuItem is used as command trigger. If true MenuItemDataView has to create a CommandView that calls RaiseCommand function of this MenuItemData.")>
    Public Property IsCommandItem As Boolean
        Get
            Return _IsCommandItem
        End Get
        Set
            _IsCommandItem = Value
            RaisePropertyChanged("IsCommandItem")
        End Set
    End Property
    Private _IsCommandItem As Boolean

    ''' <summary>
    ''' Each handler of Command receives the parameter unchanged; with no handler attached, the call
    ''' does nothing.
    ''' </summary>
    Public Sub RaiseCommand(parameter As Object)
        RaiseEvent Command(parameter)
    End Sub
    Public Event Command(parameter As Object)

End Class

End Namespace
