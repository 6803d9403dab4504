' Keeps the list of standard data fields, which belongs to no application model, and hands out
' fresh lists built from the XMLSerializer Clone of that list.
Imports GALNOTIA.Tools
Imports System.Runtime.Serialization


Namespace ApplicationModel

<DataContract()> _
Public Class StandardDataFields
    Inherits AppModelItem

    Public Sub New()
        MyBase.New(Nothing) ' no app model
    End Sub

    ''' <summary>
    ''' Returns Nothing, which matches the Nothing passed to the base constructor.
    ''' </summary>
    Public Overrides ReadOnly Property AppModel As AppModel
        Get
            Return Nothing
        End Get
    End Property

    <DataMember()> _
    <System.ComponentModel.Browsable(False)> _
    Public Property Fields As List(Of StandardDataField)
        Get
            If Me._Fields Is Nothing Then Me._Fields = New List(Of StandardDataField)
            Return Me._Fields
        End Get
        Set(ByVal value As List(Of StandardDataField))
            Me._Fields = value
        End Set
    End Property
    Private _Fields As List(Of StandardDataField)

#Region " Create New Fields From Standard Fields "

    ''' <summary>
    ''' Returns a copy of the standard data fields.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetStandardFieldsCopy(ByVal dataNode As DataNode) As List(Of StandardDataField)
        ' Clone receives Fields, which the getter creates if missing, so an empty template yields
        ' an empty list.
        Dim xmlSerializer As New XMLSerializer(Of List(Of StandardDataField))
        Dim copyCollection As New List(Of StandardDataField)

        ' copy
        For Each standardField As StandardDataField In xmlSerializer.Clone(Me.Fields)
            copyCollection.Add(standardField)
        Next

        Return copyCollection
    End Function

    <IgnoreDataMember()> _
    Public ReadOnly Property LastStandardFieldColumnName As String
        Get
            ' Read once from the last field and cached, so later changes to Fields are not
            ' reflected. With an empty Fields list the index is -1, and the list throws
            ' ArgumentOutOfRangeException.
            If Me._LastStandardFieldColumnName = "" Then Me._LastStandardFieldColumnName = Me.Fields(Me.Fields.Count - 1).ColumnName
            Return Me._LastStandardFieldColumnName
        End Get
    End Property
    Private _LastStandardFieldColumnName As String

#End Region ' Create New Fields From Standard Fields

End Class
End Namespace
