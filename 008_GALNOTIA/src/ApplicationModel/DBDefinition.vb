' Holds one database connection definition that is edited through a property grid and saved with
' DataContract serialization. Setters raise PropertyChanged. Once Intro has attached
' OnPropertyChanged, each change that matters for the connection recomputes IsComplete through
' GetIsComplete, sets HasChangedAfterAdapterCreation and drops TestResult, while any change clears
' the cached Info text. Password and CustomConnectionString are not serialized directly; the
' private PasswordData and CustomConnectionStringData members carry them encrypted through
' M4App.SymetricEncyptionProvider with AESKEY. GetConnectionString picks either the custom string
' or one built from ServerName, SchemaName and the credentials, and AdapterClass maps DBType to
' the adapter library and class.
Imports GALNOTIA.Tools
Imports System.Windows.Input
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace ApplicationModel

    ''' <summary>
    ''' Defines the properties of a database server.
    ''' Includes options like, database type, database name, etc.
    ''' </summary>
    <DataContract()>
    <[ReadOnly](True)>
    Public Class DBDefinition
        Inherits DataObject

        ''' <summary>
        ''' Both serialized secret members pass this same value to Encrypt when writing and to
        ''' Decrypt when reading.
        ''' </summary>
        Private Const AESKEY As String = "AES_KEY_PLACEHOLDER"

        ''' <summary>
        ''' Raised from Intro as the last step of both the constructor and deserialization.
        ''' </summary>
        Public Event HasBeenLoaded()
        ''' <summary>
        ''' Set only by Intro, in the same step that attaches OnPropertyChanged; OnPropertyChanged
        ''' returns early while it is False.
        ''' </summary>
        Private isLoaded As Boolean

        Private _Title As String
        <DataMember()>
        <Browsable(True)>
        <[ReadOnly](True)>
        <Category("DBDefinition")>
        <Description("Defined label for DBDefinition.")>
        Public Property Title() As String
            Get
                Return _Title
            End Get
            Set(ByVal Value As String)
                ' VB string comparison treats Nothing and "" as equal, so changing one to the
                ' other raises nothing. Title is not in OnPropertyChanged's list, so a new title
                ' clears Info but leaves IsComplete and TestResult alone.
                If _Title <> Value Then
                    ' check if the string conforms a valid label
                    NamedProperties.NamedDataProperties.MandatoryLabelProperties.Test(Value)
                    _Title = Value
                    RaisePropertyChanged("Title")
                End If
            End Set
        End Property

        <IgnoreDataMember()>
        <Browsable(False)>
        Public ReadOnly Property Header As String
            Get
                ' Falls back in order. For example, with Title empty and ServerName "srv1" the
                ' header is "srv1", and with both empty it is the fixed text.
                If Title <> "" Then
                    Return Title
                ElseIf ServerName <> "" Then
                    Return ServerName
                Else
                    Return "Untitled Database"
                End If
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' Returns Title even when it is empty, without Header's fallbacks.
            Return Title
        End Function

        Private _Description As String
        <DataMember(EmitDefaultValue:=False)>
        <Browsable(True)>
        <[ReadOnly](True)>
        <Category("DBDefinition")>
        <Description("Free text.")>
        Public Property Description() As String
            Get
                Return _Description
            End Get
            Set(Value As String)
                If _Description <> Value Then
                    _Description = Value
                    RaisePropertyChanged("Description")
                End If
            End Set
        End Property

        Private _info As String
        <IgnoreDataMember()>
        <Browsable(False)>
        Public ReadOnly Property Info As String
            Get
                ' Built on first read. OnPropertyChanged resets _info, so it is rebuilt after
                ' later edits.
                If _info = "" Then
                    _info = "Definition: " & Description
                    _info = _info & vbNewLine & "Server name: " & ServerName
                    _info = _info & vbNewLine & "Database name: " & SchemaName
                    _info = _info & vbNewLine & "User name: " & UserName
                    ' The connection-string line is added only with Windows authentication. If
                    ' UseCustomConnectionString is also set, it shows the custom string.
                    If WindowsAuthentication Then
                        _info = _info & vbNewLine & "Connection string: " & GetConnectionString()
                    End If

                End If
                Return _info
            End Get
        End Property

        Private _Key As String
        <DataMember(EmitDefaultValue:=False)>
        <Browsable(True)>
        <[ReadOnly](True)>
        <Category("DBDefinition")>
        <Description("Key to identify this DBDefinition.")>
        Public Property Key() As String
            Get
                Return _Key
            End Get
            Set(Value As String)
                ' Raises no PropertyChanged, so a new Key neither clears Info nor marks the
                ' adapter as stale.
                _Key = Value
            End Set
        End Property

        ''' <summary>
        ''' Set by OnPropertyChanged on any change that matters for the connection; cleared by
        ''' M4App.GetDBAdapter when it builds an adapter from the current state.
        ''' </summary>
        Public HasChangedAfterAdapterCreation As Boolean

        ''' <summary>
        ''' Raised only when IsComplete actually flips, because the setter returns early on an equal
        ''' value.
        ''' </summary>
        Public Event IsCompleteChanged(dbDefinition As DBDefinition)
        Private _IsComplete As Boolean
        <IgnoreDataMember()>
        <Browsable(False)>
        Public Property IsComplete As Boolean
            Get
                Return _IsComplete
            End Get
            Set(value As Boolean)
                If _IsComplete = value Then Return
                _IsComplete = value
                RaisePropertyChanged("IsComplete")
                RaiseEvent IsCompleteChanged(Me)
            End Set
        End Property

        Private Function GetIsComplete() As Boolean
            ' Empty checks here treat Nothing like "". Example: ServerName "srv", SchemaName "db",
            ' WindowsAuthentication True, UseCustomConnectionString False gives True with no user
            ' name. With UseCustomConnectionString True, only a non-empty CustomConnectionString
            ' counts, whatever the authentication mode.
            If ServerName = "" Then Return False
            If SchemaName = "" Then Return False
            If WindowsAuthentication AndAlso Not UseCustomConnectionString Then Return True
            If UseCustomConnectionString Then
                If CustomConnectionString = "" Then Return False
                Return True
            Else
                If UserName = "" Then Return False
                If Password = "" Then Return False
                Return True
            End If
        End Function

        <[ReadOnly](True)>
        <Browsable(False)>
        <IgnoreDataMember()>
        Public ReadOnly Property DBTypes As List(Of DBType)
            Get
                ' Built on first read from every value of the DBType enum and cached, so each read
                ' returns the same list instance.
                If _DBTypes Is Nothing Then
                    _DBTypes = New List(Of DBType)
                    For Each t As DBType In [Enum].GetValues(GetType(DBType))
                        _DBTypes.Add(t)
                    Next
                End If
                Return _DBTypes
            End Get
        End Property
        Private _DBTypes As List(Of DBType)

        ''' <summary>
        ''' New instances start as MySql.
        ''' </summary>
        Private _DBType As DBType = DBType.MySql
        <DataMember(EmitDefaultValue:=False)>
        <Browsable(True)>
        <[ReadOnly](True)>
        <Category("DBDefinition")>
        <Description("Type of database server.")>
        Public Property DBType As DBType
            Get
                Return _DBType
            End Get
            Set(Value As DBType)
                ' There is no equality check, so assigning the current value still raises
                ' PropertyChanged. That counts as a change in OnPropertyChanged and clears
                ' TestResult. The same holds for ServerName, SchemaName, UserName and Password.
                _DBType = Value
                RaisePropertyChanged("DBType")
            End Set
        End Property

        Private _ServerName As String
        <DataMember(EmitDefaultValue:=False)>
        <Browsable(True)>
        <[ReadOnly](True)>
        <Category("DBDefinition")>
        <Description("Name of server that hosts the database.")>
        Public Property ServerName() As String
            Get
                Return _ServerName
            End Get
            Set(ByVal Value As String)
                ' Validation runs before storing, so a value rejected by a throw never reaches
                ' _ServerName.
                NamedProperties.NamedDataProperties.NullableLabelProperties.Test(Value)
                _ServerName = Value
                RaisePropertyChanged("ServerName")
            End Set
        End Property

        Private _SchemaName As String
        <DataMember(EmitDefaultValue:=False)>
        <Browsable(True)>
        <[ReadOnly](True)>
        <Category("DBDefinition")>
        <Description("Name of database 'schema'. The term 'schema' is used different in different database types: MySQL: TABLE_SCHEMA; MsSQL: TABLE_CATALOG; ORACLE: TABLE_OWNER.")>
        Public Property SchemaName() As String
            Get
                Return _SchemaName
            End Get
            Set(ByVal Value As String)
                NamedProperties.NamedDataProperties.NullableLabelProperties.Test(Value)
                _SchemaName = Value
                RaisePropertyChanged("SchemaName")
            End Set
        End Property

        <IgnoreDataMember()>
        Public ReadOnly Property AdapterClass As ClassData
            Get
                ' A new ClassData is built on each read. The library path is marked relative, and
                ' the class name is the namespace-qualified DBAdapter inside that library.
                Dim myClassData As New ClassData
                Select Case Me.DBType
                    Case DBType.MySql
                        myClassData.Library.FileName = "M4MySqlAdapter.dll"
                        myClassData.Library.IsRelative = True
                        myClassData.ClassName = "M4MySqlAdapter.DBAdapter"
                    Case DBType.MsSQL
                        myClassData.Library.FileName = "M4MsSqlAdapter.dll"
                        myClassData.Library.IsRelative = True
                        myClassData.ClassName = "M4MsSqlAdapter.DBAdapter"
                    Case DBType.Oracle
                        myClassData.Library.FileName = "M4OracleAdapter.dll"
                        myClassData.Library.IsRelative = True
                        myClassData.ClassName = "M4OracleAdapter.DBAdapter"
                    Case Else
                        ' Any DBType value other than the three handled ones makes reading this
                        ' property throw.
                        Throw New Exceptions.StandardException("Unexpected DBType: " & Me.DBType.ToString())
                End Select
                Return myClassData
            End Get
        End Property


        Private _WindowsAuthentication As Boolean
        <DataMember(EmitDefaultValue:=False)>
        <Browsable(True)>
        <Category("DBAccessData")>
        <Description("Set true to use windows authentication.")>
        Public Property WindowsAuthentication As Boolean
            Get
                Return _WindowsAuthentication
            End Get
            Set(Value As Boolean)
                _WindowsAuthentication = Value
                RaisePropertyChanged("WindowsAuthentication")
            End Set
        End Property

        Private _UserName As String
        <DataMember(EmitDefaultValue:=False)>
        <Browsable(True)>
        <Category("DBDefinition")>
        <Description("Username for server authentication.")>
        Public Property UserName() As String
            Get
                Return _UserName
            End Get
            Set(ByVal Value As String)
                NamedProperties.NamedDataProperties.NullableLabelProperties.Test(Value)
                _UserName = Value
                RaisePropertyChanged("UserName")
            End Set
        End Property

        Private _Password As String
        <IgnoreDataMember()>
        <Browsable(False)>
        Public Property Password() As String
            Get
                Return _Password
            End Get
            Set(ByVal Value As String)
                NamedProperties.NamedDataProperties.NullableLabelProperties.Test(Value)
                _Password = Value
                RaisePropertyChanged("Password")
            End Set
        End Property

        <DataMember(EmitDefaultValue:=False)>
        Private Property PasswordData() As String
            Get
                ' An empty or Nothing password is passed through unencrypted. With
                ' EmitDefaultValue False, Nothing is not written at all.
                If _Password = "" Then
                    Return _Password
                End If

                Return M4App.SymetricEncyptionProvider.Encrypt(_Password, AESKEY)
            End Get
            Set(ByVal Value As String)
                ' Empty input is stored as is and never sent to Decrypt.
                If Value = "" Then
                    _Password = Value
                    Return
                End If

                _Password = M4App.SymetricEncyptionProvider.Decrypt(Value, AESKEY)
            End Set
        End Property

        Private _UseCustomConnectionString As Boolean
        <DataMember(EmitDefaultValue:=False)>
        <Browsable(True)>
        <Category("DBDefinition")>
        <Description("Set true to use defined connection string, false to use generated connection string.")>
        Public Property UseCustomConnectionString As Boolean
            Get
                Return _UseCustomConnectionString
            End Get
            Set(Value As Boolean)
                _UseCustomConnectionString = Value
                RaisePropertyChanged("UseCustomConnectionString")
            End Set
        End Property

        Private _CustomConnectionString As String

        <IgnoreDataMember()>
        <Browsable(True)>
        <Category("DBDefinition")>
        <Description("Custom connection string. Will be used if UseCustomConnectionString is true.")>
        Public Property CustomConnectionString As String
            Get
                Return _CustomConnectionString
            End Get
            Set(value As String)
                _CustomConnectionString = value
                RaisePropertyChanged("CustomConnectionString")
            End Set
        End Property

        <DataMember(EmitDefaultValue:=False)>
        Private Property CustomConnectionStringData As String
            Get
                If _CustomConnectionString = "" Then
                    Return _CustomConnectionString
                End If
                Return M4App.SymetricEncyptionProvider.Encrypt(_CustomConnectionString, AESKEY)
            End Get
            Set(value As String)
                If value = "" Then
                    _CustomConnectionString = value
                    Return
                End If

                _CustomConnectionString = M4App.SymetricEncyptionProvider.Decrypt(value, AESKEY)
            End Set
        End Property

        ''' <summary>
        ''' Set the CustomConnectionString from as defined by properties
        ''' </summary>
        Public Sub SetCustomConnectionString()
            ' Goes through the public setter, so PropertyChanged fires. OnPropertyChanged acts on
            ' it only while UseCustomConnectionString is True.
            CustomConnectionString = GetConnectionStringFromProperties()
        End Sub

        ''' <summary>
        ''' Will get the "active" connection string. 
        ''' Depending on UseCustomConnectionString the custom connection string or
        ''' a generated connetion string, from the other properties, will be returned
        ''' </summary>
        Public Function GetConnectionString() As String
            ' Reads the backing fields directly, so the result follows the current flag at each
            ' call.
            If _UseCustomConnectionString Then
                Return _CustomConnectionString
            Else
                Return GetConnectionStringFromProperties()
            End If
        End Function

        ''' <summary>
        ''' Generate a full action ADO.NET connection string from information in
        ''' the other properties of this class.
        ''' </summary>
        Private Function GetConnectionStringFromProperties() As String
            ' Oracle strings carry no database name; SchemaName is not used here. Example:
            ' ServerName "orcl", UserName "u", Password "p" gives "Data Source=orcl;User
            ' Id=u;Password=p;".
            If Me.DBType = DBType.Oracle Then
                If WindowsAuthentication Then
                    Return "Data Source=" + ServerName + ";Trusted_Connection=True;"
                Else
                    ' Dont use the safe credential property, but get the plain password
                    Return "Data Source=" + ServerName + ";User Id=" + UserName + ";Password=" + Password + ";"
                End If
            End If

            ' Example for MySql or MsSQL: ServerName "srv", SchemaName "db", UserName "u",
            ' Password "p" gives "Server=srv;Database=db;User Id=u;Password=p;".
            If WindowsAuthentication Then
                Return "Server=" + ServerName + ";Database=" + SchemaName + ";Trusted_Connection=True;"
            Else
                ' Dont use the safe credential property, but get the plain password
                Return "Server=" + ServerName + ";Database=" + SchemaName + ";User Id=" + UserName + ";Password=" + Password + ";"
            End If
        End Function

        Private _TestResult As TestResult
        <DataMember(EmitDefaultValue:=False)>
        <ExpandableObject()>
        Public Property TestResult As TestResult
            Get
                Return _TestResult
            End Get
            Set(value As TestResult)
                _TestResult = value
                RaisePropertyChanged("TestResult")
                ' IsTested is derived from TestResult, so bindings to it are notified as well.
                RaisePropertyChanged("IsTested")
            End Set
        End Property

        <IgnoreDataMember()>
        Public ReadOnly Property IsTested As Boolean
            Get
                If TestResult Is Nothing Then Return False
                ' Only a Passed result counts. Any other result type, like no result at all,
                ' yields False.
                Return TestResult.Result = TestResultType.Passed
            End Get
        End Property

        Private Sub OnPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
            ' Cleared before the isLoaded check, so every property change, including those this
            ' method raises itself, forces Info to be rebuilt.
            _info = Nothing
            If Not isLoaded Then Return

            Dim doIt As Boolean

            ' Names not listed here, such as Title, Description, IsComplete, TestResult and
            ' IsTested, leave doIt False. This is why the IsComplete and TestResult assignments
            ' below re-enter this handler without looping.
            Select Case e.PropertyName
                Case "DBType", "ServerName", "SchemaName", "WindowsAuthentication"
                    doIt = True
                Case "UseCustomConnectionString"
                    ' This flag selects the active connection string in every mode.
                    doIt = True
                Case "UserName", "Password"
                    ' Credentials are ignored while they don't feed the active connection string,
                    ' that is, under Windows authentication or a custom string.
                    If WindowsAuthentication OrElse UseCustomConnectionString Then Return
                    doIt = True
                Case "CustomConnectionString"
                    ' The custom string matters only while it is the active one.
                    If Not UseCustomConnectionString Then Return
                    doIt = True
            End Select

            If doIt Then
                Me.IsComplete = GetIsComplete()
                Me.HasChangedAfterAdapterCreation = True
                ' Setting this to Nothing raises TestResult and IsTested, so a changed definition
                ' reads as untested until it is tested again.
                Me.TestResult = Nothing
            End If

        End Sub

        <OnDeserialized>
        Private Sub OnDeserialized(ByVal context As StreamingContext)
            ' Computed from the deserialized values before Intro attaches the handler. Because
            ' IsComplete starts False, a complete definition raises IsCompleteChanged here.
            Me.IsComplete = GetIsComplete()
            Intro()
        End Sub

        Public Sub New()
            Intro()
        End Sub

        ''' <summary>
        ''' Called by both New and OnDeserialized. From then on, OnPropertyChanged receives this
        ''' instance's own PropertyChanged events.
        ''' </summary>
        Private Sub Intro()
            isLoaded = True
            AddHandler PropertyChanged, AddressOf OnPropertyChanged
            RaiseEvent HasBeenLoaded()
        End Sub

    End Class

End Namespace
