' A data field that is always a standard field, forced mandatory and read-only, with flags
' limiting it to main tables or to history tables. Its numeric ID is not serialized; it is looked
' up from the data model by full field name and cached.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Namespace ApplicationModel
<DataContract()> Public Class StandardDataField
    Inherits DataField

    Public Sub New(parentNode As DataNode)
        MyBase.New(parentNode)
        ' Intro also runs after deserialization, which happens after member values are read, so
        ' the mandatory and read-only flags are forced on whatever was stored.
        Me.Intro()
    End Sub
    <OnDeserialized()>
    Private Sub OnDeserialized(ByVal context As StreamingContext)
        Me.Intro()
    End Sub
    Private Sub Intro()
        Me.IsMandatory = True
        Me.IsReadOnly = True
    End Sub

    <Browsable(False)> <IgnoreDataMember>
    Public Overrides ReadOnly Property IsStandardField As Boolean
        Get
            Return True
        End Get
    End Property


    Private _IsHistoryTableOnly As Boolean
    <DataMember(EmitDefaultValue:=True)>
    <Browsable(True)> <Category("StandardDataField")> <Description("Defines if standard field is used for history tables only.")>
    Property IsHistoryTableOnly As Boolean
        Get
            Return Me._IsHistoryTableOnly
        End Get
        Set(value As Boolean)
            Me._IsHistoryTableOnly = value
        End Set
    End Property
    Private _IsMainTableOnly As Boolean
    <DataMember(EmitDefaultValue:=True)>
    <Browsable(True)> <Category("StandardDataField")> <Description("Defines if standard field is used for main tables only.")>
    Property IsMainTableOnly As Boolean
        Get
            Return Me._IsMainTableOnly
        End Get
        Set(value As Boolean)
            Me._IsMainTableOnly = value
        End Set
    End Property

    Private _FieldID As System.Nullable(Of Integer)
    <Browsable(True)> <Category("StandardDataField")> <Description("Numeric field ID. Unique for data model scope.")>
    <[ReadOnly](True)>
    <IgnoreDataMember()> Public Overrides Property FieldID As Integer?
        Get
            ' The lookup runs only while no ID is cached and a parent node exists. A missing data
            ' model leaves the value Nothing and the lookup is retried on the next read; once
            ' found, the ID is kept until it is set explicitly.
            If Me._FieldID Is Nothing AndAlso Me.ParentNode IsNot Nothing Then
                Dim dtm = Me.ParentNode.GetDataModel
                If dtm IsNot Nothing Then
                    Me._FieldID = dtm.GetFieldID(Me.FullFieldName)
                End If
            End If
            Return Me._FieldID
        End Get
        Set(value As Integer?)
            Me._FieldID = value
        End Set
    End Property
End Class
End Namespace
