' Holds a row's fields and looks them up either by the data field's Guid or by the access key.
' Each lookup is a linear scan that returns the first match, or Nothing when no field matches.
Imports System.Collections.ObjectModel

Namespace EmployModel

    Public Class EmployFields
        Inherits ObservableCollection(Of EmployField)

        Public Function ContainsDataField(id As Guid) As Boolean
            For Each item As EmployField In Me
                If item.AccessField.DataField.Guid = id Then Return True
            Next
            Return False
        End Function

        Public Function GetField(dataFieldID As Guid) As EmployField
            For Each item As EmployField In Me
                If item.AccessField.DataField.Guid = dataFieldID Then Return item
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The default indexer lets callers write fields("key") to find a field by its AccessKey
        ''' rather than by position.
        ''' </summary>
        Default Public ReadOnly Property Field(ByVal key As String) As EmployField
            Get
                For Each item As EmployField In Me
                    If item.AccessField.AccessKey = key Then Return item
                Next
                Return Nothing
            End Get
        End Property
    End Class


End Namespace
