' Describes one file location, either as a file name with an optional directory, possibly relative
' to the application directory, or as an HTTP address. The setters keep the two forms exclusive: a
' non-empty HTTP address clears the file parts, and a non-empty file name, directory or a true
' IsRelative clears the address. Each change raises PropertyChanged for the property and for
' derived flags such as IsEmpty. FileLocator turns the stored parts into one path or address for
' use.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports GALNOTIA.Tools

Namespace ApplicationModel
<DataContract>
Public Class FileData
  Implements INotifyPropertyChanged

  Protected Overridable Sub RaisePropertyChanged(ByVal propertyName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
  End Sub
  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  ''' <summary>
  ''' The file parts are cleared before HTTPAddress, and clearing them never touches the address
  ''' because only non-empty values trigger the cross-clearing.
  ''' </summary>
  Public Sub Reset()
    Me.FileName = ""
    Me.Directory = ""
    Me.IsRelative = False
    Me.HTTPAddress = ""
  End Sub

  <DataMember(EmitDefaultValue:=False)>
  <Browsable(True)>
  <Category("FileData")>
  <Description("HTTP address of file.")>
  Public Property HTTPAddress() As String
    Get
      ' Empty and Nothing both read back as Nothing, so with EmitDefaultValue False an empty
      ' address is left out of the serialized data.
      If _HTTPAddress = "" Then Return Nothing
      Return _HTTPAddress
    End Get
    Set(ByVal value As String)
      If value <> _HTTPAddress Then
        _HTTPAddress = value
        ' Clearing FileName here re-enters its setter, but with an empty value it does not clear
        ' HTTPAddress again, so the calls do not loop.
        If _HTTPAddress <> "" Then
          Me.FileName = ""
          Me.Directory = ""
          Me.IsRelative = False
        End If
        RaisePropertyChanged(NameOf(HTTPAddress))
        RaisePropertyChanged(NameOf(IsEmpty))
        RaisePropertyChanged(NameOf(HasFileName))
      End If
    End Set
  End Property
  Private _HTTPAddress As String


  <DataMember(EmitDefaultValue:=False)>
  <Browsable(True)>
  <Category("FileData")>
  <Description("Name of file. Can contain the path id not defined in Directory.")>
  Public Property FileName() As String
    Get
      If _FileName = "" Then Return Nothing
      Return _FileName
    End Get
    Set(ByVal value As String)
      If value <> _FileName Then
        _FileName = value
        ' A non-empty name switches the location to file mode by dropping any HTTP address; an
        ' empty name leaves the address alone.
        If _FileName <> "" Then Me.HTTPAddress = ""
        RaisePropertyChanged(NameOf(FileName))
        RaisePropertyChanged(NameOf(IsEmpty))
        RaisePropertyChanged(NameOf(HasFileName))
      End If
    End Set
  End Property
  Private _FileName As String

  <DataMember(EmitDefaultValue:=False)>
  <Browsable(True)>
  <Category("FileData")>
  <Description("Directory of file.")>
  Public Property Directory() As String
    Get
      If _Directory = "" Then Return Nothing
      Return _Directory
    End Get
    Set(ByVal value As String)
      ' Stripping runs only when IsRelative is already true, so IsRelative must be set before
      ' Directory. String.Replace removes every occurrence of the application directory, not only
      ' a leading one. A DataContract serializer assigns members alphabetically by default, so
      ' Directory arrives before IsRelative and is stored as written.
      If value IsNot Nothing AndAlso Me.IsRelative Then
        value = value.Replace(M4App.AppProperties.AppDirectory, "")
      End If
      ' VB string comparison treats Nothing and "" as equal, so switching between them raises no
      ' event.
      If value <> _Directory Then
        _Directory = value
        If _Directory <> "" Then Me.HTTPAddress = ""
        RaisePropertyChanged(NameOf(Directory))
        RaisePropertyChanged(NameOf(IsEmpty))
      End If
    End Set
  End Property
  Private _Directory As String

  <DataMember(EmitDefaultValue:=False)>
  <Browsable(True)>
  <Category("FileData")>
  <Description("Set to true if directory is relative to application directory.")>
  Public Property IsRelative() As Boolean
    Get
      Return _IsRelative
    End Get
    Set(ByVal value As Boolean)
      If _IsRelative <> value Then
        _IsRelative = value
        ' Only turning IsRelative on clears the address; turning it off changes nothing else.
        If _IsRelative Then Me.HTTPAddress = ""
        RaisePropertyChanged(NameOf(IsRelative))
      End If
    End Set
  End Property
  Private _IsRelative As Boolean

  <IgnoreDataMember>
  <Browsable(False)>
  Public ReadOnly Property FileLocator As String
    Get
      ' Example: FileName "a.txt", Directory "data" and IsRelative True give
      ' CombinePath(AppDirectory, CombinePath("data", "a.txt")). Without a file name, the HTTP
      ' address is returned as it is. A directory alone yields Nothing.
      If FileName <> "" Then
        Dim Locator As String = FileName
        If Locator <> "" Then
          If Directory <> "" Then
            Locator = StringFunctions.CombinePath(Directory, Locator)
          End If
          If IsRelative Then
            Locator = StringFunctions.CombinePath(M4App.AppProperties.AppDirectory, Locator)
          End If
        End If
        Return Locator
      ElseIf HTTPAddress <> "" Then
        Return HTTPAddress
      End If
      Return Nothing
    End Get
  End Property

  <IgnoreDataMember>
  <Browsable(False)>
  Public ReadOnly Property IsEmpty As Boolean
    Get
      ' Reads the backing fields directly. A directory without a file name still counts as not
      ' empty, while IsRelative never affects the result.
      If _FileName <> "" Then Return False
      If _Directory <> "" Then Return False
      If _HTTPAddress <> "" Then Return False
      Return True
    End Get
  End Property

  <IgnoreDataMember>
  <Browsable(False)>
  Public ReadOnly Property HasFileName As Boolean
    Get
      If _FileName = "" Then Return False
      Return True
    End Get
  End Property

End Class

End Namespace
