' Describes one entry of a keyed list of standard classes: its list key, whether it is the
' default, and a display title with an optional resource key. Header prefers Title, then
' ClassName, then "[none]", and ToString returns it, so the entry shows that text in lists.
Imports GALNOTIA.ApplicationModel
Imports System.ComponentModel
Imports System.Runtime.Serialization
Namespace ApplicationModel
<DataContract()> Public Class DefinedClassData
    Inherits ClassData


    ''' <summary>
    ''' DefinedClassesData.DefaultClassData picks the first item that has this flag.
    ''' </summary>
    <DataMember()> <Category("DefinedClassData")> _
    Public Property IsDefault() As Boolean
        Get
            Return Me._IsDefault
        End Get
        Set(value As Boolean)
            Me._IsDefault = value
        End Set
    End Property
    Private _IsDefault As Boolean
    ''' <summary>
    ''' DefinedClasses keeps only the settings entries whose Key equals its DefinedClassKey.
    ''' </summary>
    <DataMember()> <Category("DefinedClassData")> _
    Public Property Key As String
        Get
            Return Me._Key
        End Get
        Set(value As String)
            Me._Key = value
        End Set
    End Property
    Private _Key As String

    <DataMember()> <Browsable(True)> <Description("Title is used as header if defined and HeaderResourceKey is not defined or found.")> _
    <Category("DefinedClassData")> _
    Public Property Title As String
        Get

            Return Me._Title
        End Get
        Set(value As String)
            ' Header is derived from Title, so Header is announced as well as Title.
            If Me._Title <> value Then
                Me._Title = value
                RaisePropertyChanged("Title")
                RaisePropertyChanged("Header")
            End If

        End Set
    End Property
    Private _Title As String

    <DataMember(EmitDefaultValue:=False)> <Browsable(True)> _
    <Description("Resource key for resource to be used as title in Back Office Client. Leave blank to use Header.")> _
    <Category("DefinedClassData")> _
    Public Property TitleResourceKey As String
        Get

            Return Me._TitleResourceKey
        End Get
        Set(value As String)
            Me._TitleResourceKey = value
            RaisePropertyChanged("TitleResourceKey")
        End Set
    End Property
    Private _TitleResourceKey As String

    <IgnoreDataMember> <Browsable(False)> _
    Public Shadows ReadOnly Property Header As String
        Get
            If Me.Title <> "" Then
                Return Me.Title
            ElseIf Me.ClassName <> "" Then
                Return Me.ClassName
            Else
                Return "[none]"
            End If
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return Me.Header
    End Function
End Class

End Namespace
