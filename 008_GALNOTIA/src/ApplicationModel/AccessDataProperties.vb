Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace ApplicationModel
    ''' <summary>
    ''' Data type specific settings of an AccessField: the default value a new record gets. Settings
    ''' that hold nothing report IsEmpty and are not stored.
    ''' </summary>
    <DataContract()>
    Public Class AccessDataProperties
        Inherits DataObject

        ''' <summary>
        ''' Keeps the owning field so Header can show its title. AccessField is not serialized, so
        ''' an instance built by the DataContractSerializer, which skips constructors, has none.
        ''' </summary>
        Public Sub New(accessField As AccessField)
            Me.AccessField = accessField
        End Sub

        <IgnoreDataMember> <Browsable(False)>
        Public ReadOnly Property AccessField As AccessField

        <IgnoreDataMember> <Browsable(False)>
        Public ReadOnly Property Header As String
            Get
                ' Without an owning field, Header gives an empty string instead of failing.
                If AccessField Is Nothing Then Return ""
                Return AccessField.Header
            End Get
        End Property

        Private _DefaultValue As Object

        ''' <summary>
        ''' EmitDefaultValue:=False leaves a DefaultValue of Nothing out of the stored XML, matching
        ''' what IsEmpty reports.
        ''' </summary>
        <DataMember(EmitDefaultValue:=False)> <Browsable(True)> <Category("Default")> <Description("Value a new record gets.")>
        Public Property DefaultValue As Object
            Get
                Return _DefaultValue
            End Get
            Set(value As Object)
                _DefaultValue = value
                RaisePropertyChanged("DefaultValue")
            End Set
        End Property

        <IgnoreDataMember> <Browsable(False)>
        Public Overridable ReadOnly Property IsEmpty As Boolean
            Get
                ' In the base class only DefaultValue counts. Each derived class adds its own
                ' settings with AndAlso, so a single set value makes the whole object non-empty.
                Return DefaultValue Is Nothing
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Default settings of a date field. Besides a fixed DefaultValue, it can default to the
    ''' server's date moved by an offset, and it can set the date a picker starts at.
    ''' </summary>
    <DataContract()>
    Public Class AccessDateProperties
        Inherits AccessDataProperties

        Public Sub New(accessField As AccessField)
            MyBase.New(accessField)
        End Sub

        Private _SystemDateIsDefaultValue As Boolean

        <DataMember()> <Browsable(True)> <Category("Default")> <Description("A new record gets the server's date and time, moved by DefaultDateOffset.")>
        Public Property SystemDateIsDefaultValue As Boolean
            Get
                Return _SystemDateIsDefaultValue
            End Get
            Set(value As Boolean)
                _SystemDateIsDefaultValue = value
                RaisePropertyChanged("SystemDateIsDefaultValue")
            End Set
        End Property

        Private _DefaultDateOffset As TimeSpanInfo

        <DataMember()> <Browsable(True)> <Category("Default")> <Description("Offset added to the server date for the default value.")>
        Public Property DefaultDateOffset As TimeSpanInfo
            Get
                ' The offset is created the first time it is read, without a change notification.
                ' The getter never returns Nothing, so IsEmpty below can call
                ' DefaultDateOffset.IsEmpty directly. That read also leaves an instance in the
                ' field.
                If _DefaultDateOffset Is Nothing Then _DefaultDateOffset = New TimeSpanInfo
                Return _DefaultDateOffset
            End Get
            Set(value As TimeSpanInfo)
                _DefaultDateOffset = value
                RaisePropertyChanged("DefaultDateOffset")
            End Set
        End Property

        Private _StartDateOffset As TimeSpanInfo

        <DataMember()> <Browsable(True)> <Category("Default")> <Description("Offset added to the server date for the date a date picker starts at.")>
        Public Property StartDateOffset As TimeSpanInfo
            Get
                ' Created on first read, the same way as DefaultDateOffset.
                If _StartDateOffset Is Nothing Then _StartDateOffset = New TimeSpanInfo
                Return _StartDateOffset
            End Get
            Set(value As TimeSpanInfo)
                _StartDateOffset = value
                RaisePropertyChanged("StartDateOffset")
            End Set
        End Property

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                ' Empty only when all four parts hold nothing. For example,
                ' SystemDateIsDefaultValue = True with DefaultValue Nothing gives False, because
                ' Not True fails the chain. The two offsets decide by their own IsEmpty.
                Return MyBase.IsEmpty AndAlso Not SystemDateIsDefaultValue AndAlso DefaultDateOffset.IsEmpty AndAlso StartDateOffset.IsEmpty
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Default settings of a string field: a fixed DefaultValue, or the login name of the user who
    ''' creates the record.
    ''' </summary>
    <DataContract()>
    Public Class AccessStringProperties
        Inherits AccessDataProperties

        Public Sub New(accessField As AccessField)
            MyBase.New(accessField)
        End Sub

        Private _LoginNameIsDefaultValue As Boolean

        <DataMember()> <Browsable(True)> <Category("Default")> <Description("A new record gets the user's login name.")>
        Public Property LoginNameIsDefaultValue As Boolean
            Get
                Return _LoginNameIsDefaultValue
            End Get
            Set(value As Boolean)
                _LoginNameIsDefaultValue = value
                RaisePropertyChanged("LoginNameIsDefaultValue")
            End Set
        End Property

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                ' Setting LoginNameIsDefaultValue alone is enough to make the settings non-empty.
                Return MyBase.IsEmpty AndAlso Not LoginNameIsDefaultValue
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Default settings of a time span field: a fixed DefaultValue, or the server's time of day.
    ''' </summary>
    <DataContract()>
    Public Class AccessTimeSpanProperties
        Inherits AccessDataProperties

        Public Sub New(accessField As AccessField)
            MyBase.New(accessField)
        End Sub

        Private _SystemTimeIsDefaultValue As Boolean

        <DataMember()> <Browsable(True)> <Category("Default")> <Description("A new record gets the server's time of day.")>
        Public Property SystemTimeIsDefaultValue As Boolean
            Get
                Return _SystemTimeIsDefaultValue
            End Get
            Set(value As Boolean)
                _SystemTimeIsDefaultValue = value
                RaisePropertyChanged("SystemTimeIsDefaultValue")
            End Set
        End Property

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                ' Setting SystemTimeIsDefaultValue alone makes IsEmpty False, even when
                ' DefaultValue is Nothing.
                Return MyBase.IsEmpty AndAlso Not SystemTimeIsDefaultValue
            End Get
        End Property

    End Class
End Namespace
