' Holds a serializable list of DBDefinition entries and finds one by Guid; the list is created on
' first read, so Items never returns Nothing, even after Nothing is assigned.
Imports System.Collections.ObjectModel
Imports System.Runtime.Serialization

Namespace ApplicationModel
<DataContract>
Public Class AppDBDefinitions

    <DataMember>
    Public Property Items As ObservableCollection(Of DBDefinition)
        Get
            If _Items Is Nothing Then _Items = New ObservableCollection(Of DBDefinition)

            Return _Items
        End Get
        Set(value As ObservableCollection(Of DBDefinition))
            _Items = value

        End Set
    End Property
    Private _Items As ObservableCollection(Of DBDefinition)


    ''' <summary>
    ''' Scans the list in order and returns the first entry whose Guid matches, or Nothing when none
    ''' does.
    ''' </summary>
    Public Function DBDefinition(guid As Guid) As DBDefinition
        For Each def As DBDefinition In Items
            If def.Guid = guid Then
                Return def
            End If
        Next

        Return Nothing
    End Function


End Class
End Namespace
