' Defines the serializable data-contract types of the application model: a user settings record
' and a base for gallery objects that report property changes. UserSettings holds options, main
' window geometry, a language key that falls back to the installed UI culture, and a map of
' DBStatusPair values keyed by Guid that is created on demand. DataObject supplies change
' notification, a Guid assigned on first read, reflective property copying and XML output.
' ClassData derives from it to name a class and a library file, and it forwards the library's own
' change events with a "Library." prefix. Private DataMember properties carry the stored values so
' that the public accessors can compute fallbacks.
Imports GALNOTIA.Tools
Imports System.IO
Imports System.Runtime.Serialization
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes
Imports System.ComponentModel
Imports System.Windows

Namespace ApplicationModel

#Region "AppModel data"

    <DataContract()>
    Public Class UserSettings

        ''' <summary>
        ''' A new instance starts at True and no member here changes it. A serializer that skips
        ''' initializers, as the data-contract serializer does, leaves the value False.
        ''' </summary>
        <IgnoreDataMember()>
        Public ReadOnly Property IsFirstTime As Boolean = True

        <DataMember()>
        Public Property UsageAccepted As Boolean

        <IgnoreDataMember()>
        Public ReadOnly Property LanguageKey As String
            Get
                If LanguageKeyData = "" Then
                    ' Both Nothing and "" compare equal to "" in VB, so an unset key falls back to
                    ' the installed UI language, uppercased. For example, a German system UI gives
                    ' "DE".
                    Return Globalization.CultureInfo.InstalledUICulture.TwoLetterISOLanguageName.ToUpper(M4App.InvariantCulture)
                Else
                    Return LanguageKeyData
                End If
            End Get
        End Property

        Public Sub SetLanguageKey(key As String)

            ' Only a non-null two-character key is stored, and its case is kept as given. For
            ' example, "en" is stored as "en" and "eng" is ignored, so this method cannot reset
            ' the key to the culture fallback.
            If key Is Nothing OrElse key.Length <> 2 Then
                Return
            End If

            LanguageKeyData = key

        End Sub

        ''' <summary>
        ''' This property is private but still serialized, so the chosen key round-trips while
        ''' SetLanguageKey stays the only way to write it.
        ''' </summary>
        <DataMember()>
        Private Property LanguageKeyData As String


        <DataMember()>
        Public Property CustomUserName As String

        <DataMember()>
        Public Property CustomDomainName As String

        <DataMember()>
        Public Property ShowPassword As Boolean

        <DataMember()>
        Public Property AlterFields As Boolean

        <DataMember()>
        Public Property DropDeletedFields As Boolean

        <DataMember()>
        Public Property MainWindowWidth As Double

        <DataMember()>
        Public Property MainWindowHeight As Double

        <DataMember()>
        Public Property MainWindowTop As Double

        <DataMember()>
        Public Property MainWindowLeft As Double

        <DataMember()>
        Public Property MainWindowMaximized As Boolean

        <DataMember()>
        Public Property SideBarWidth As Double

        Private _AppDBStatus As Dictionary(Of Guid, DBStatusPair)

        <DataMember()>
        Public Property AppDBStatus As Dictionary(Of Guid, DBStatusPair)
            Get
                ' The dictionary is created lazily, so callers get an empty map rather than
                ' Nothing when the setter or deserialized data supplied none.
                If _AppDBStatus Is Nothing Then
                    _AppDBStatus = New Dictionary(Of Guid, DBStatusPair)
                End If
                Return _AppDBStatus
            End Get
            Set(value As Dictionary(Of Guid, DBStatusPair))
                _AppDBStatus = value
            End Set
        End Property

    End Class

    ''' <summary>Applied to actions that can create new documents, usually for a class. Available actions with this template can be shown for objects of this class or for its derived classes.</summary>
    <DataContract()>
    Public Class ClassData
        Inherits DataObject

        ''' <summary>
        ''' Because the field is WithEvents, every reassignment moves the Handles subscription in
        ''' OnLibraryPropertyChanged to the new FileData.
        ''' </summary>
        Private WithEvents _Library As FileData

        <DataMember(EmitDefaultValue:=False)>
        <Browsable(False)>
        Private Property LibraryData As FileData
            Get

                ' An empty library is written as Nothing, so EmitDefaultValue:=False leaves it out
                ' of the serialized data.
                If _Library Is Nothing OrElse _Library.IsEmpty Then
                    Return Nothing
                Else
                    Return _Library
                End If

            End Get
            Set(value As FileData)

                _Library = value

                ' The event is raised for the public Library property, because that is the one the
                ' UI binds to.
                RaisePropertyChanged("Library")

            End Set
        End Property

        Private Sub OnLibraryPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _Library.PropertyChanged

            ' The FileData stays the sender and the name is prefixed, so a FileLocator change
            ' arrives as "Library.FileLocator" and the UI can tell it is a nested change.
            RaisePropertyChanged(sender, "Library." + e.PropertyName)

        End Sub

        <IgnoreDataMember()>
        <Browsable(True)>
        <Category("ClassData")>
        <Description("Path to library.")>
        <ExpandableObject()>
        Public ReadOnly Property Library As FileData
            Get

                If _Library Is Nothing Then
                    ' Creating the FileData here also subscribes to its events through WithEvents,
                    ' so Library is never Nothing.
                    _Library = New FileData
                End If

                Return _Library

            End Get
        End Property

        Private _ClassName As String
        <DataMember(EmitDefaultValue:=False)>
        <Browsable(True)>
        <Category("ClassData")>
        <Description("Class name.")>
        Public Property ClassName As String
            Get
                Return _ClassName
            End Get
            Set(value As String)
                ' VB treats Nothing and "" as equal here, so moving between them raises nothing.
                ' Header is raised too because it is derived from ClassName.
                If _ClassName <> value Then
                    _ClassName = value
                    RaisePropertyChanged("ClassName")
                    RaisePropertyChanged("Header")
                End If
            End Set
        End Property

        <IgnoreDataMember()>
        <Browsable(False)>
        Public ReadOnly Property AssemblyLocator As String
            Get

                ' An explicit library path wins. Otherwise the DLL name comes from the first
                ' dotted segment of the class name, so "Foo.Bar.Baz" becomes "Foo.dll" in the
                ' application directory. Reading Library here creates an empty FileData if none
                ' exists.
                If Library.FileLocator = "" Then
                    If ClassName = "" Then
                        Return ""
                    Else
                        Dim s = ClassName.Split("."c)(0) + ".dll"
                        s = StringFunctions.CombinePath(M4App.AppProperties.AppDirectory, s)
                        Return s
                    End If
                Else
                    Return Library.FileLocator
                End If

            End Get
        End Property

        ''' <summary>If True, no information has been defined for this ClassData.</summary>
        <IgnoreDataMember()>
        <Browsable(False)>
        Public ReadOnly Property IsEmpty As Boolean
            Get
                ' The field is read directly, not through Library, so checking emptiness never
                ' creates a FileData.
                If _Library IsNot Nothing AndAlso Not _Library.IsEmpty Then
                    Return False
                End If
                If _ClassName <> "" Then
                    Return False
                End If
                'no information has been defined
                Return True
            End Get
        End Property

        <IgnoreDataMember()>
        <Browsable(False)>
        Public ReadOnly Property IsDefined As Boolean
            Get
                ' Unlike IsEmpty, this ignores the library, so a library path alone does not count
                ' as defined.
                If _ClassName = "" Then
                    Return False
                End If
                Return True
            End Get
        End Property

        <IgnoreDataMember()>
        <Browsable(False)>
        Public Overridable ReadOnly Property Header As String
            Get

                If _ClassName <> "" Then
                    Return _ClassName
                End If

                Return "[none]"

            End Get
        End Property


    End Class

    ''' <summary>Base class for classes in Application UserModel that can be included in gallery.</summary>
    <Runtime.Serialization.DataContract(IsReference:=True)>
    Public Class DataObject
        Implements ITemplate
        Implements INotifyPropertyChanged

        Public Sub New()

        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>Raises PropertyChanged</summary>
        ''' <param name="propertyName">Name of the property.</param>
        ''' <remarks>Must be called in the set method when a property changes.</remarks>
        Protected Overridable Sub RaisePropertyChanged(ByVal propertyName As String)

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))

        End Sub

        ''' <summary>Raises PropertyChanged</summary>
        ''' <param name="sender">The sender to be used. This information will be used in the UI, to check whether DataContext of the UI is the object or its property.</param>
        ''' <param name="propertyName">Name of the property.</param>
        Protected Overridable Sub RaisePropertyChanged(ByVal sender As Object, ByVal propertyName As String)

            ' This overload lets forwarded nested changes keep the original sender instead of Me.
            RaiseEvent PropertyChanged(sender, New PropertyChangedEventArgs(propertyName))

        End Sub

        ''' <summary>Creates a ITemplate copy of this object. The copy should be assigned to DiagramModel knowing that descendants can provide without modification.</summary>
        ''' <returns></returns>
        ''' <remarks>Returns MemberwiseClone</remarks>
        Public Function TemplateCopy() As ITemplate Implements ITemplate.TemplateCopy

            ' The clone is shallow, so reference fields such as the library FileData are shared.
            ' The Guid is copied, so the copy reports the same ID as the original.
            Return CType(MemberwiseClone(), ITemplate)

        End Function

        Private _GuidData As Guid

        ''' <summary>Get the unique ID for this item.</summary>
        <DataMember()>
        <Browsable(False)>
        Protected Property GuidData As Guid
            Get
                ' The ID is created on first read, so every object has one. Once it has been read
                ' or serialized it stays fixed, and deserialization restores it through the
                ' setter.
                If _GuidData = Guid.Empty Then
                    _GuidData = Guid.NewGuid
                End If
                Return _GuidData
            End Get
            Set(value As Guid)
                _GuidData = value
            End Set
        End Property

        ''' <summary>Get the unique ID for this item.</summary>
        <Browsable(True)>
        <Category("DataObject")>
        <Description("Unique item ID. Use this ID to search in an AppModel XML file for this item.")>
        <IgnoreDataMember()>
        Public ReadOnly Property Guid As Guid
            Get
                Return GuidData
            End Get
        End Property

        Public Sub SetProperties(ByVal dataObject As DataObject)

            ' GetProperties returns only public properties, so private LibraryData and protected
            ' GuidData are not copied. The CanWrite check skips read-only members such as Guid and
            ' Library.
            Dim pinfos = Me.GetType.GetProperties

            For Each pinfo In pinfos

                If pinfo.CanWrite Then

                    If dataObject Is Nothing Then
                        ' Passing Nothing resets every public writable property instead of
                        ' copying.
                        pinfo.SetValue(Me, Nothing)
                    Else
                        ' GetValue reads from dataObject with the property of Me's runtime type,
                        ' so dataObject must be of that type or derived from it.
                        pinfo.SetValue(Me, pinfo.GetValue(dataObject))
                    End If

                End If

            Next

        End Sub

        Public Overridable Function ToXML() As String

            Dim xs As New XMLSerializer(Of DataObject)
            ' The runtime type is passed so that members of derived classes such as ClassData are
            ' included, not only those of DataObject.
            Return xs.GetXML(Me, Me.GetType)

        End Function

    End Class

#End Region

End Namespace
